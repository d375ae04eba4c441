' Keeps one work-day record per employee and date in MOVIMIENTOS_JORNADAS. CREATE builds the table
' and its lookup index. INSERT, UPDATE and DELETE write inside a SqlTransaction that the caller
' supplies, while the EXISTE functions, SELECT_COUNT and DESCRIPCION_HORARIO each open a
' connection of their own. Rows have no key column, so every method that targets one row finds it
' by the pair LEGAJO and FECHA. Writers stamp F_ALTA or F_MODI with the local clock and USUARIO
' with the USUARIO value in scope. CADENA_SELECT is a joined query that adds the employee name and
' the weekday.
Imports System.Data.SqlClient

Public Class oMOVIMIENTOS_JORNADAS
    ''' <summary>
    ''' The table and its index are created on the same transaction, so a rollback by the caller
    ''' after a failed index step leaves neither. The table has no primary key, and nothing stops
    ''' two rows from sharing LEGAJO and FECHA.
    ''' </summary>
    Public Shared Sub CREATE(ByVal trs As SqlTransaction)

        Dim cadena_sql As String

        cadena_sql = "CREATE TABLE MOVIMIENTOS_JORNADAS " & _
                     "(LEGAJO NVARCHAR(12), " & _
                     "FECHA DATE NOT NULL, " & _
                     "DESCRIPCION_HORARIO NVARCHAR(50), " & _
                     "HORAS_N REAL, " & _
                     "HORAS_S REAL, " & _
                     "HORAS_50 REAL, " & _
                     "HORAS_100 REAL, " & _
                     "OBSERVACIONES NVARCHAR(50), " & _
                     "F_ALTA DATETIME, " & _
                     "F_MODI DATETIME, " & _
                     "USUARIO NVARCHAR(30))"
        Using cmd As New SqlCommand(cadena_sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' The composite index serves the LEGAJO plus FECHA filters used by UPDATE, DELETE, EXISTE
        ' and DESCRIPCION_HORARIO, and its leading column also serves EXISTE_LEGAJO.
        Using cmd = New SqlCommand("CREATE NONCLUSTERED INDEX " & _
                                   "IX_MOVIMIENTOS_JORNADAS ON " & _
                                   "MOVIMIENTOS_JORNADAS (LEGAJO, FECHA)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Both joins are LEFT, so a movement with no TABLA_LEGAJOS match still appears, with NOMBRE
    ''' NULL. DATEPART(dw) follows the server's DATEFIRST setting: with DATEFIRST 7 a Sunday gives
    ''' 1. That number selects the TIPOS_DIA_SEMANA row, and LEFT keeps two characters of its
    ''' description, so "Lunes" becomes "Lu".
    ''' </summary>
    Public Shared CADENA_SELECT As String = "SELECT MOVIMIENTOS_JORNADAS.*, TABLA_LEGAJOS.NOMBRE AS NOMBRE, " & _
                                            "DATEPART(dw, MOVIMIENTOS_JORNADAS.FECHA) AS DIA_SEMANA, " & _
                                            "LEFT(TIPOS_DIA_SEMANA.DESCRIPCION, 2) AS DESCRIPCION_DIA_SEMANA " & _
                                            "FROM ((MOVIMIENTOS_JORNADAS LEFT JOIN TABLA_LEGAJOS " & _
                                            "ON TABLA_LEGAJOS.LEGAJO = MOVIMIENTOS_JORNADAS.LEGAJO) LEFT JOIN TIPOS_DIA_SEMANA " & _
                                            "ON TIPOS_DIA_SEMANA.TIPO = DATEPART(dw, MOVIMIENTOS_JORNADAS.FECHA))"

    ''' <summary>
    ''' Adds a row in the caller's transaction without looking for an existing one, so keeping one
    ''' row per employee and day is up to the caller, for example by testing EXISTE first. F_MODI
    ''' stays NULL until UPDATE runs, and the Decimal hour values land in REAL columns.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date, ByVal descripcion_jornada As String, _
                             ByVal horas_normales As Decimal, ByVal horas_simples As Decimal, ByVal horas_50 As Decimal, _
                             ByVal horas_100 As Decimal, ByVal observaciones As String)

        Using cmd = New SqlCommand("INSERT INTO MOVIMIENTOS_JORNADAS " & _
                                   "(LEGAJO, FECHA, DESCRIPCION_HORARIO, HORAS_N, HORAS_S, HORAS_50, HORAS_100, OBSERVACIONES, F_ALTA, USUARIO) VALUES " & _
                                   "(@LEGAJO, @FECHA, @DESCRIPCION_HORARIO, @HORAS_NORMALES, @HORAS_SIMPLES, @HORAS_50, @HORAS_100, @OBSERVACIONES, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION_HORARIO", descripcion_jornada)
            cmd.Parameters.AddWithValue("@HORAS_NORMALES", horas_normales)
            cmd.Parameters.AddWithValue("@HORAS_SIMPLES", horas_simples)
            cmd.Parameters.AddWithValue("@HORAS_50", horas_50)
            cmd.Parameters.AddWithValue("@HORAS_100", horas_100)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            ' The creation time comes from the clock of the machine running this code, not from
            ' the database server.
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now())
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Rewrites every column except the key pair and F_ALTA. Every row sharing LEGAJO and FECHA is
    ''' changed, and a pair with no row changes nothing without raising an error.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date, ByVal descripcion_jornada As String, _
                             ByVal horas_normales As Decimal, ByVal horas_simples As Decimal, ByVal horas_50 As Decimal, _
                             ByVal horas_100 As Decimal, ByVal observaciones As String)

        Using cmd = New SqlCommand("UPDATE MOVIMIENTOS_JORNADAS SET " & _
                                   "DESCRIPCION_HORARIO = @DESCRIPCION_HORARIO, " & _
                                   "HORAS_N = @HORAS_NORMALES, " & _
                                   "HORAS_S = @HORAS_SIMPLES, " & _
                                   "HORAS_50 = @HORAS_50, " & _
                                   "HORAS_100 = @HORAS_100, " & _
                                   "OBSERVACIONES = @OBSERVACIONES, " & _
                                   "F_MODI = @F_MODI, " & _
                                   "USUARIO = @USUARIO " & _
                                   "WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION_HORARIO", descripcion_jornada)
            cmd.Parameters.AddWithValue("@HORAS_NORMALES", horas_normales)
            cmd.Parameters.AddWithValue("@HORAS_SIMPLES", horas_simples)
            cmd.Parameters.AddWithValue("@HORAS_50", horas_50)
            cmd.Parameters.AddWithValue("@HORAS_100", horas_100)
            cmd.Parameters.AddWithValue("OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now())
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Removes all rows for the pair; a pair with no row is not an error.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date)

        Using cmd = New SqlCommand("DELETE FROM MOVIMIENTOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs on its own connection, outside any caller transaction. COUNT(*) always returns exactly
    ''' one number, so the Object from ExecuteScalar converts straight to Integer.
    ''' </summary>
    Public Shared Function EXISTE(ByVal legajo As String, ByVal fecha As Date) As Boolean

        Dim cantidad As Integer

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                cantidad = cmd.ExecuteScalar()
                If cantidad > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when the employee has any work-day row at all, whatever its date.
    ''' </summary>
    Public Shared Function EXISTE_LEGAJO(ByVal legajo As String) As Boolean

        Dim cantidad As Integer

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_JORNADAS WHERE LEGAJO = @LEGAJO", cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cantidad = cmd.ExecuteScalar()
                If cantidad > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    Public Shared Function SELECT_COUNT() As Integer

        Dim cantidad As Integer

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_JORNADAS", cnn)
                cantidad = cmd.ExecuteScalar()
                Return cantidad
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A read-only property that takes arguments. It returns an empty string both when no row
    ''' matches and when the column is NULL, so callers cannot tell those cases apart. If the pair
    ''' is duplicated, only the first row read is used.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION_HORARIO(ByVal legajo As String, ByVal fecha As Date) As String
        Get

            Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlCommand("SELECT DESCRIPCION_HORARIO FROM MOVIMIENTOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cnn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    cmd.Parameters.AddWithValue("@FECHA", fecha)

                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As String
                    If dr.Read Then
                        If dr.Item(0) IsNot DBNull.Value Then
                            resultado = dr.Item(0).ToString
                        Else
                            resultado = ""
                        End If
                    Else
                        resultado = ""
                    End If
                    dr.Close()
                    Return resultado
                End Using
            End Using
        End Get
    End Property
End Class
