Imports System.Text.RegularExpressions

''' <summary>
''' A session's side of the database: the SQLite connection of its current database, its
''' transaction, and the statements SQL Server runs itself (databases, backups, logins).
''' </summary>
Public Class Motor
    Implements IDisposable

    Public BASE_ACTUAL As String
    Private ReadOnly BASE_INICIAL As String
    Private cn As SqliteConnection
    Private enTransaccion As Boolean

    Public Sub New(base As String)
        Usar(base)
        BASE_INICIAL = BASE_ACTUAL
    End Sub

    Private Sub Usar(base As String)
        Dim archivo = Catalogo.ArchivoDe(base)
        If archivo Is Nothing Then
            Throw New ErrorSql(4060, "Cannot open database """ & base & """ requested by the login. The login failed.")
        End If
        If cn IsNot Nothing Then cn.Dispose()
        cn = Catalogo.Abrir(archivo)
        BASE_ACTUAL = If(String.Equals(base, "master", StringComparison.OrdinalIgnoreCase), "master", base)
    End Sub

    Public Sub Iniciar()
        ' A second Iniciar while a transaction is open throws here. SQL Server instead nests BEGIN
        ' TRANSACTION and raises @@TRANCOUNT.
        If enTransaccion Then Throw New ErrorSql(3902, "Nested transactions are not supported by this stand-in.")
        Correr("BEGIN IMMEDIATE", Nothing)
        enTransaccion = True
    End Sub

    Public Sub Confirmar()
        If Not enTransaccion Then Throw New ErrorSql(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        enTransaccion = False
        Correr("COMMIT", Nothing)
    End Sub

    Public Sub Deshacer()
        If Not enTransaccion Then Throw New ErrorSql(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        enTransaccion = False
        Correr("ROLLBACK", Nothing)
    End Sub

    ''' <summary>
    ''' The pooled connection is handed to a new user: what was left open is rolled back and the
    ''' login's database is current again.
    ''' </summary>
    Public Sub Reiniciar()
        ' Only the open transaction and the current database are reset. SQL Server's connection
        ' reset also clears SET options, temporary tables and other session state.
        If enTransaccion Then Deshacer()
        If BASE_ACTUAL <> BASE_INICIAL Then Usar(BASE_INICIAL)
    End Sub

    Public Iterator Function Ejecutar(sql As String, parametros As Dictionary(Of String, Object)) As IEnumerable(Of Resultado)
        For Each sentencia In Traductor.Dividir(sql)
            Yield EjecutarUna(sentencia, parametros)
        Next
    End Function

    Private Function EjecutarUna(sentencia As String, parametros As Dictionary(Of String, Object)) As Resultado
        Dim m As Match

        m = Regex.Match(sentencia, "^USE\s+\[?([^\]\s;]+)\]?\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            Usar(m.Groups(1).Value)
            Return New Resultado
        End If

        ' Only the name and the first FILENAME are used. SIZE, LOG ON and the other options that
        ' SQL Server honours are ignored.
        m = Regex.Match(sentencia, "^CREATE\s+DATABASE\s+\[((?:[^\]]|\]\])+)\].*?FILENAME\s*=\s*'((?:[^']|'')+)'", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If m.Success Then
            Catalogo.CrearBase(m.Groups(1).Value.Replace("]]", "]"), Ruta(m.Groups(2).Value))
            Return New Resultado
        End If

        ' The copy is a SQLite file made by VACUUM INTO, not a SQL Server backup. An existing file
        ' is deleted first, whereas SQL Server by default appends a new backup set to it.
        m = Regex.Match(sentencia, "^BACKUP\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+TO\s+DISK\s*=\s*'((?:[^']|'')+)'", RegexOptions.IgnoreCase)
        If m.Success Then
            Respaldar(m.Groups(1).Value.Replace("]]", "]"), Ruta(m.Groups(2).Value))
            Return New Resultado
        End If

        m = Regex.Match(sentencia, "^ALTER\s+LOGIN\s+\[((?:[^\]]|\]\])+)\]\s+WITH\s+PASSWORD\s*=\s*N?'((?:[^']|'')*)'\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            Catalogo.CambiarPassword(m.Groups(1).Value.Replace("]]", "]"), m.Groups(2).Value.Replace("''", "'"))
            Return New Resultado
        End If

        m = Regex.Match(sentencia, "^ALTER\s+TABLE\s+\[?(\w+)\]?\s+DROP\s+COLUMN\s+\[?(\w+)\]?\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            ' SQLite refuses to drop a column that a trigger uses, so the column's day-only triggers
            ' go first. A rename rewrites the column in their bodies but not in their names, so they
            ' are found by the column their WHEN names now.
            Dim cuando As New Regex("\bWHEN\s+NEW\.(""?)" & Regex.Escape(m.Groups(2).Value) & "\1\s", RegexOptions.IgnoreCase)
            Dim disparadores = Correr("SELECT name, sql FROM sqlite_master WHERE type = 'trigger' AND tbl_name = @TABLA COLLATE NOCASE",
                                      New Dictionary(Of String, Object) From {{"@TABLA", m.Groups(1).Value}})
            For Each fila In disparadores.Filas.Where(Function(f) cuando.IsMatch(CStr(f(1))))
                Correr("DROP TRIGGER [" & CStr(fila(0)) & "]", Nothing)
            Next
        End If

        Dim traducidas = Traductor.Traducir(sentencia)
        Dim resultado = Correr(traducidas(0), parametros)
        For i = 1 To traducidas.Count - 1
            Correr(traducidas(i), parametros)
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' A path as the T-SQL gives it, with backslashes taken as folder separators.
    ''' </summary>
    Private Shared Function Ruta(texto As String) As String
        Return texto.Replace("''", "'").Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    Private Sub Respaldar(base As String, archivo As String)
        Dim origen = Catalogo.ArchivoDe(base)
        If origen Is Nothing Then Throw New ErrorSql(911, "Database '" & base & "' does not exist. Make sure that the name is entered correctly.")
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(archivo)))
        If File.Exists(archivo) Then File.Delete(archivo)
        Using copia = Catalogo.Abrir(origen)
            Using cmd = copia.CreateCommand()
                cmd.CommandText = "VACUUM INTO @ARCHIVO"
                cmd.Parameters.AddWithValue("@ARCHIVO", archivo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function Correr(sql As String, parametros As Dictionary(Of String, Object)) As Resultado
        Try
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                If parametros IsNot Nothing Then
                    For Each p In parametros
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using lector = cmd.ExecuteReader()
                    Dim resultado As New Resultado
                    If lector.FieldCount > 0 Then
                        Dim esquema = lector.GetColumnSchema()
                        Do While lector.Read()
                            Dim fila(lector.FieldCount - 1) As Object
                            lector.GetValues(fila)
                            resultado.Filas.Add(fila)
                        Loop
                        resultado.Columnas = Columnas(lector, esquema, resultado.Filas)
                    End If
                    lector.Close()
                    resultado.Cantidad = Math.Max(lector.RecordsAffected, 0)
                    Return resultado
                End Using
            End Using
        Catch ex As SqliteException
            Throw Traductor.ErrorDe(ex)
        Catch ex As InvalidOperationException When ex.Message.StartsWith("Must add values for the following parameters")
            Dim nombre = ex.Message.Substring(ex.Message.IndexOf(":"c) + 1).Split(","c)(0).Trim()
            Throw New ErrorSql(137, "Must declare the scalar variable """ & nombre & """.")
        End Try
    End Function

    ''' <summary>
    ''' Each column goes back as its declared SQL Server type; a computed one by the values it holds.
    ''' </summary>
    Private Shared Function Columnas(lector As SqliteDataReader, esquema As ObjectModel.ReadOnlyCollection(Of DbColumn), filas As List(Of Object())) As List(Of Columna)
        Dim lista As New List(Of Columna)
        For i = 0 To lector.FieldCount - 1
            Dim declarado = If(esquema(i).DataTypeName, "").ToUpperInvariant()
            Dim c As New Columna With {.Nombre = lector.GetName(i), .Tipo = TipoColumna.Entero, .Largo = 4}
            If esquema(i).BaseColumnName Is Nothing Then declarado = ""
            Dim tipo = Regex.Match(declarado, "^[A-Z0-9]+").Value
            Select Case tipo
                Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "TEXT", "NTEXT" : c.Tipo = TipoColumna.Texto
                Case "BIT" : c.Tipo = TipoColumna.Bit
                Case "TINYINT" : c.Largo = 1
                Case "SMALLINT" : c.Largo = 2
                Case "BIGINT" : c.Largo = 8
                Case "REAL" : c.Tipo = TipoColumna.Real
                ' DECIMAL, NUMERIC and MONEY go back as 8-byte floating point, not as the exact
                ' decimal and money types that SQL Server sends.
                Case "FLOAT", "DECIMAL", "NUMERIC", "MONEY" : c.Tipo = TipoColumna.Real : c.Largo = 8
                Case "DATETIME", "SMALLDATETIME", "DATETIME2" : c.Tipo = TipoColumna.FechaHora
                Case "DATE" : c.Tipo = TipoColumna.Fecha
                Case "TIME" : c.Tipo = TipoColumna.Hora
                Case "INT", "INTEGER"
                Case Else
                    Dim indice = i
                    Dim valor = filas.Select(Function(f) f(indice)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
                    If TypeOf valor Is String Then
                        c.Tipo = TipoColumna.Texto
                    ElseIf TypeOf valor Is Double Then
                        c.Tipo = TipoColumna.Real : c.Largo = 8
                    ElseIf filas.Any(Function(f) TypeOf f(indice) Is Long AndAlso (CLng(f(indice)) > Integer.MaxValue OrElse CLng(f(indice)) < Integer.MinValue)) Then
                        c.Largo = 8
                    End If
            End Select
            lista.Add(c)
        Next
        Return lista
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub

End Class
