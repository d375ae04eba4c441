Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites the T-SQL that TP sends into SQLite's dialect, and SQLite's errors into SQL Server's.
''' </summary>
Module Traductor

    Private Enum Clase
        Nombre
        Cadena
        Numero
        Parametro
        Simbolo
    End Enum

    Private Class Pieza
        Public Texto As String
        Public Tipo As Clase
        Public Sub New(texto As String, tipo As Clase)
            Me.Texto = texto
            Me.Tipo = tipo
        End Sub
        Public Function Es(ParamArray textos As String()) As Boolean
            Return (Tipo = Clase.Nombre OrElse Tipo = Clase.Simbolo) AndAlso textos.Any(Function(t) String.Equals(t, Texto, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Private ReadOnly FUNCIONES_TEXTO As String() = {"TLEFT", "TRIGHT", "LTRIM", "RTRIM", "TSTR"}

    Private Function Piezas(sql As String) As List(Of Pieza)
        Dim lista As New List(Of Pieza)
        Dim i = 0
        Do While i < sql.Length
            Dim c = sql(i)
            Dim inicio = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : inicio = i
                i += 1
                Do
                    If i >= sql.Length Then Throw New ErrorSql(105, "Unclosed quotation mark after the character string '" & sql.Substring(inicio) & "'.")
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then i += 2 Else Exit Do
                    Else
                        i += 1
                    End If
                Loop
                i += 1
                lista.Add(New Pieza(sql.Substring(inicio, i - inicio), Clase.Cadena))
            ElseIf c = "["c Then
                i = sql.IndexOf("]"c, i) + 1
                If i = 0 Then Throw New ErrorSql(105, "Unclosed quotation mark before the character string '" & sql.Substring(inicio) & "'.")
                lista.Add(New Pieza(sql.Substring(inicio, i - inicio), Clase.Nombre))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                i += 1
                Do While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c)
                    i += 1
                Loop
                lista.Add(New Pieza(sql.Substring(inicio, i - inicio), If(c = "@"c, Clase.Parametro, Clase.Nombre)))
            ElseIf Char.IsDigit(c) Then
                Do While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                Loop
                lista.Add(New Pieza(sql.Substring(inicio, i - inicio), Clase.Numero))
            Else
                Dim doble = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                i += If(doble = "<=" OrElse doble = ">=" OrElse doble = "<>" OrElse doble = "!=" OrElse doble = "||", 2, 1)
                lista.Add(New Pieza(sql.Substring(inicio, i - inicio), Clase.Simbolo))
            End If
        Loop
        Return lista
    End Function

    ''' <summary>
    ''' The statements of a batch, split at semicolons outside strings and brackets.
    ''' </summary>
    Public Function Dividir(sql As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim actual As New StringBuilder
        For Each p In Piezas(sql)
            If p.Texto = ";" Then
                If actual.Length > 0 Then lista.Add(actual.ToString())
                actual.Clear()
            Else
                actual.Append(If(actual.Length > 0, " ", "")).Append(p.Texto)
            End If
        Next
        If actual.Length > 0 Then lista.Add(actual.ToString())
        Return lista
    End Function

    ''' <summary>
    ''' One T-SQL statement as the SQLite statements that do its work, the first giving its result.
    ''' </summary>
    Public Function Traducir(sql As String) As List(Of String)
        Dim t = Piezas(sql)
        Dim despues As New List(Of String)
        Dim limite As String = Nothing

        ' dbo.X names X.
        For i = t.Count - 2 To 0 Step -1
            If t(i).Es("DBO") AndAlso t(i + 1).Texto = "." Then t.RemoveRange(i, 2)
        Next

        If t.Count > 2 AndAlso t(0).Es("SELECT") AndAlso t(1).Es("TOP") Then
            limite = t(2).Texto
            t.RemoveRange(1, 2)
        End If

        ' Backwards, so that what a rewrite removes lies behind the loop.
        For i = t.Count - 4 To 0 Step -1
            If t(i + 1).Texto <> "(" OrElse t(i).Tipo <> Clase.Nombre Then Continue For
            Select Case t(i).Texto.ToUpperInvariant()
                Case "LEFT", "RIGHT", "STR" : t(i).Texto = "T" & t(i).Texto.ToUpperInvariant()
                Case "DATEPART"
                    ' Only the weekday datepart is accepted; any other, such as year or month,
                    ' raises error 155 here, though SQL Server supports them.
                    If Not t(i + 2).Es("DW", "WEEKDAY") Then Throw New ErrorSql(155, "'" & t(i + 2).Texto & "' is not a recognized datepart option in this stand-in.")
                    t(i).Texto = "DATEPART_DW"
                    t.RemoveRange(i + 2, 2)
                Case "CONVERT"
                    ' Only CONVERT to DATE is accepted, while SQL Server converts to any type.
                    If Not t(i + 2).Es("DATE") Then Throw New ErrorSql(243, "Type " & t(i + 2).Texto & " is not a defined system type in this stand-in.")
                    t(i).Texto = "CONVERT_DATE"
                    t.RemoveRange(i + 2, 2)
            End Select
        Next

        ' + joins strings when either side is one.
        For i = 1 To t.Count - 2
            ' A + between two text columns stays SQLite's numeric addition, because only a string
            ' literal or a text-function call beside it marks it as concatenation; SQL Server
            ' concatenates any two strings.
            If t(i).Texto = "+" AndAlso (t(i - 1).Tipo = Clase.Cadena OrElse t(i + 1).Tipo = Clase.Cadena OrElse
                                          t(i + 1).Es(FUNCIONES_TEXTO) OrElse LlamadaDeTexto(t, i - 1)) Then
                t(i).Texto = "||"
            End If
        Next

        Dim primero = t(0).Texto.ToUpperInvariant()
        If primero = "DELETE" AndAlso Not t(1).Es("FROM") Then
            t.Insert(1, New Pieza("FROM", Clase.Nombre))
        ElseIf primero = "UPDATE" Then
            ' UPDATE T SET ... FROM T WHERE ...: the FROM names the same table.
            For i = 2 To t.Count - 2
                If t(i).Es("FROM") AndAlso t(i + 1).Es(t(1).Texto) Then
                    t.RemoveRange(i, 2)
                    Exit For
                End If
            Next
        ElseIf primero = "CREATE" Then
            t.RemoveAll(Function(p) p.Es("CLUSTERED", "NONCLUSTERED"))
            If t(1).Es("TABLE") Then Columnas(t, t(2).Texto, 4, t.Count - 1, despues)
        ElseIf primero = "ALTER" AndAlso t(1).Es("TABLE") AndAlso t(3).Es("ADD") Then
            t.Insert(4, New Pieza("COLUMN", Clase.Nombre))
            Columnas(t, t(2).Texto, 5, t.Count, despues)
        ElseIf primero = "SP_RENAME" Then
            Dim partes = Literal(t(1).Texto).Split("."c)
            Return New List(Of String) From {"ALTER TABLE [" & partes(0) & "] RENAME COLUMN [" & partes(1) & "] TO [" & Literal(t(3).Texto) & "]"}
        End If

        Dim texto = String.Join(" ", t.Select(Function(p) p.Texto))
        If limite IsNot Nothing Then texto &= " LIMIT " & limite
        despues.Insert(0, texto)
        Return despues
    End Function

    Private Function Literal(texto As String) As String
        Return texto.Substring(1, texto.Length - 2).Replace("''", "'")
    End Function

    ''' <summary>
    ''' Whether the piece at fin closes a call of a string function.
    ''' </summary>
    Private Function LlamadaDeTexto(t As List(Of Pieza), fin As Integer) As Boolean
        If t(fin).Texto <> ")" Then Return False
        Dim nivel = 0
        For i = fin To 0 Step -1
            If t(i).Texto = ")" Then nivel += 1
            If t(i).Texto = "(" Then nivel -= 1
            If nivel = 0 Then Return i > 0 AndAlso t(i - 1).Es(FUNCIONES_TEXTO)
        Next
        Return False
    End Function

    Private Function DisparadoresFecha(tabla As String, columna As String) As String()
        Dim nombre = "[" & tabla.Trim("["c, "]"c) & "_" & columna.Trim("["c, "]"c) & "_FECHA_"
        Return {nombre & "I]", nombre & "U]"}
    End Function

    ''' <summary>
    ''' The column definitions from desde to hasta: text columns compare without regard to case, as
    ''' under SQL Server's default collation, and DATE columns get the triggers that keep only the day.
    ''' </summary>
    Private Sub Columnas(t As List(Of Pieza), tabla As String, desde As Integer, hasta As Integer, despues As List(Of String))
        Dim nivel = 0, inicioColumna = desde
        Dim i = desde
        Do While i < Math.Min(hasta, t.Count)
            Dim p = t(i)
            If p.Texto = "(" Then nivel += 1
            If p.Texto = ")" Then nivel -= 1
            If i = inicioColumna AndAlso nivel = 0 AndAlso Not p.Es("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") AndAlso i + 1 < t.Count Then
                Dim tipo = t(i + 1).Texto.ToUpperInvariant()
                Dim finTipo = i + 1
                If finTipo + 1 < t.Count AndAlso t(finTipo + 1).Texto = "(" Then finTipo = t.FindIndex(finTipo, Function(x) x.Texto = ")")
                If tipo.EndsWith("CHAR") OrElse tipo.EndsWith("TEXT") Then
                    ' SQLite's NOCASE folds only ASCII letters, so é and É differ here, whereas
                    ' SQL Server's default case-insensitive collation treats them as equal.
                    t.Insert(finTipo + 1, New Pieza("COLLATE NOCASE", Clase.Nombre))
                    hasta += 1
                ElseIf tipo = "DATE" Then
                    Dim nombres = DisparadoresFecha(tabla, p.Texto)
                    Dim cuerpo = " WHEN NEW." & p.Texto & " IS NOT NULL BEGIN UPDATE " & tabla & " SET " & p.Texto & " = substr(NEW." & p.Texto & ", 1, 10) || ' 00:00:00.000' WHERE rowid = NEW.rowid; END"
                    despues.Add("CREATE TRIGGER " & nombres(0) & " AFTER INSERT ON " & tabla & cuerpo)
                    despues.Add("CREATE TRIGGER " & nombres(1) & " AFTER UPDATE OF " & p.Texto & " ON " & tabla & cuerpo)
                End If
            End If
            If nivel = 0 AndAlso p.Texto = "," Then inicioColumna = i + 1
            i += 1
        Loop
    End Sub

    Public Sub RegistrarFunciones(cn As SqliteConnection)
        cn.CreateFunction("TLEFT", Function(texto As String, n As Long) If(texto Is Nothing, Nothing, texto.Substring(0, CInt(Math.Min(n, texto.Length)))))
        cn.CreateFunction("TRIGHT", Function(texto As String, n As Long) If(texto Is Nothing, Nothing, texto.Substring(texto.Length - CInt(Math.Min(n, texto.Length)))))
        ' STR with its default length 10 and no decimals: a number longer than 10 digits comes
        ' back whole and unpadded here, while SQL Server returns ten asterisks.
        cn.CreateFunction("TSTR", Function(numero As Double?) If(numero Is Nothing, Nothing, Math.Round(numero.Value, MidpointRounding.AwayFromZero).ToString("0", CultureInfo.InvariantCulture).PadLeft(10)))
        ' The weekday is fixed as Monday 1 to Sunday 7, so a Sunday gives (0 + 6) Mod 7 + 1 = 7;
        ' SQL Server's answer follows SET DATEFIRST, and under the us_english default a Sunday is
        ' 1.
        cn.CreateFunction("DATEPART_DW", Function(fecha As String) If(fecha Is Nothing, CType(Nothing, Long?), (CInt(Valores.Fecha(fecha).DayOfWeek) + 6) Mod 7 + 1))
        cn.CreateFunction("CONVERT_DATE", Function(fecha As String) If(fecha Is Nothing, Nothing, Valores.TextoFecha(Valores.Fecha(fecha))))
    End Sub

    ''' <summary>
    ''' SQLite's error as the one SQL Server gives for the same failure.
    ''' </summary>
    Public Function ErrorDe(ex As SqliteException) As ErrorSql
        Dim mensaje = ex.Message.Substring(ex.Message.IndexOf("'"c) + 1).TrimEnd("'"c, "."c)
        Dim m As Match
        m = Regex.Match(mensaje, "no such table: (?:\w+\.)?(\S+)")
        If m.Success Then Return New ErrorSql(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(mensaje, "(?:no such column: (?:\S+\.)?|has no column named )(\S+)")
        If m.Success Then Return New ErrorSql(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(mensaje, "(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.")
        ' Every UNIQUE or PRIMARY KEY failure becomes error 2627 on a constraint named PK_ and the
        ' table, even for a unique index, where SQL Server names the real constraint and gives
        ' 2601 for a unique index.
        If m.Success Then Return New ErrorSql(2627, "Violation of PRIMARY KEY constraint 'PK_" & m.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & m.Groups(1).Value & "'.")
        m = Regex.Match(mensaje, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New ErrorSql(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls.")
        m = Regex.Match(mensaje, "near ""([^""]*)"": syntax error")
        If m.Success Then Return New ErrorSql(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        m = Regex.Match(mensaje, "(?:table|index) \[?(\w+)\]? already exists")
        If m.Success Then Return New ErrorSql(2714, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Regex.Match(mensaje, "no such index: (\S+)")
        If m.Success Then Return New ErrorSql(3701, "Cannot drop the index '" & m.Groups(1).Value & "', because it does not exist or you do not have permission.")
        Return New ErrorSql(50000, mensaje)
    End Function

End Module
