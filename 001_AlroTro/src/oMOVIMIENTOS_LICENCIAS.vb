' Manages leave periods in MOVIMIENTOS_LICENCIAS, each a start and end timestamp for an employee
' with a leave code. Each period is keyed by a REGISTRO that INSERT derives from the current
' maximum and returns. Writes run on the caller's SqlTransaction, and each query opens its own
' connection. One EXISTE overload checks a proposed period against the employee's other periods.
' The other tests whether a single day falls inside any period. SELECT_CODIGO,
' SELECT_FECHA_COMIENZA and SELECT_FECHA_TERMINA read details of a matching leave, and
' CADENA_SELECT joins in names and leave descriptions.
Imports System.Data.SqlClient

Public Class oMOVIMIENTOS_LICENCIAS
    ''' <summary>
    ''' The dates are DATETIME, so a period may carry times of day; several queries below strip the
    ''' time with CONVERT(DATE) before comparing. ACTIVO has no default and is written neither by
    ''' INSERT nor by UPDATE.
    ''' </summary>
    Public Shared Sub CREATE(ByVal trs As SqlTransaction)

        Dim cadena_sql As String

        cadena_sql = "CREATE TABLE MOVIMIENTOS_LICENCIAS (" & _
                           "REGISTRO INT NOT NULL, " & _
                           "LEGAJO NVARCHAR(12) NOT NULL, " & _
                           "FECHA_COMIENZA DATETIME NOT NULL, " & _
                           "FECHA_TERMINA DATETIME NOT NULL, " & _
                           "ACTIVO BIT, " & _
                           "CODIGO_LICENCIA SMALLINT, " & _
                           "F_ALTA DATETIME, " & _
                           "F_MODI DATETIME, " & _
                           "USUARIO NVARCHAR(30), " & _
                           "CONSTRAINT PK_MOVIMIENTOS_LICENCIAS PRIMARY KEY CLUSTERED (REGISTRO))"
        Using cmd As New SqlCommand(cadena_sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        Using cmd = New SqlCommand("CREATE NONCLUSTERED INDEX " & _
                                   "IX_MOVIMIENTOS_LICENCIAS ON " & _
                                   "MOVIMIENTOS_LICENCIAS (LEGAJO)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sets REGISTRO to MAX plus one within the caller's transaction: an empty table gives 1, and a
    ''' maximum of 7 gives 8. The row is then inserted and the number returned. No overlap check
    ''' happens here; the two-date EXISTE performs that test.
    ''' </summary>
    Public Shared Function INSERT(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha_comienza As Date, ByVal fecha_termina As Date, ByVal codigo_licencia As Short) As Integer

        Dim registro As Integer

        Using cmd As New SqlCommand("SELECT MAX(REGISTRO) FROM MOVIMIENTOS_LICENCIAS", trs.Connection, trs)
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            If dr.Read() = True Then
                ' This covers the empty table, where MAX returns a single row holding NULL.
                If IsDBNull(dr.Item(0)) = False Then
                    registro = CInt(dr.Item(0)) + 1
                Else
                    registro = 1
                End If
            Else
                registro = 1
            End If
            ' The reader must be closed before the INSERT runs on the same connection.
            dr.Close()
        End Using

        Using cmd = New SqlCommand("INSERT INTO MOVIMIENTOS_LICENCIAS " & _
                                   "(REGISTRO, LEGAJO, FECHA_COMIENZA, FECHA_TERMINA, CODIGO_LICENCIA, F_ALTA, USUARIO) VALUES " & _
                                   "(@REGISTRO, @LEGAJO, @FECHA_COMIENZA, @FECHA_TERMINA, @CODIGO_LICENCIA, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA_COMIENZA", fecha_comienza)
            cmd.Parameters.AddWithValue("@FECHA_TERMINA", fecha_termina)
            cmd.Parameters.AddWithValue("@CODIGO_LICENCIA", codigo_licencia)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now())
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
        Return registro
    End Function

    ''' <summary>
    ''' Finds the row by REGISTRO and rewrites the employee, both dates and the code. F_ALTA and
    ''' ACTIVO are left as they are.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal registro As Integer, ByVal legajo As String, ByVal fecha_comienza As Date, ByVal fecha_termina As Date, ByVal codigo_licencia As Short)

        Using cmd = New SqlCommand("UPDATE MOVIMIENTOS_LICENCIAS SET " & _
                                   "LEGAJO = @LEGAJO, " & _
                                   "FECHA_COMIENZA = @FECHA_COMIENZA, " & _
                                   "FECHA_TERMINA = @FECHA_TERMINA, " & _
                                   "CODIGO_LICENCIA = @CODIGO_LICENCIA, " & _
                                   "F_MODI = @F_MODI, " & _
                                   "USUARIO = @USUARIO " & _
                                   "WHERE REGISTRO = @REGISTRO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA_COMIENZA", fecha_comienza)
            cmd.Parameters.AddWithValue("@FECHA_TERMINA", fecha_termina)
            cmd.Parameters.AddWithValue("@CODIGO_LICENCIA", codigo_licencia)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now())
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' AND binds tighter than OR, so a row counts when its range holds the proposed start or holds
    ''' the proposed end. Rows whose start equals the proposed start, or whose end equals the
    ''' proposed end, are excluded. Existing 1–10 March against proposed 5–15 March gives 1 &lt;= 5
    ''' and 10 &gt;= 5, so True. Re-checking an unchanged period gives False. Existing 3–4 March
    ''' inside proposed 1–10 March holds neither endpoint and is not counted. Full timestamps are
    ''' compared.
    ''' </summary>
    Public Shared Function EXISTE(ByVal legajo As String, ByVal fecha_comienza As Date, ByVal fecha_termina As Date) As Boolean
        Dim cantidad As Integer
        Dim consulta As String

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT COUNT(*) FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO AND FECHA_COMIENZA <> @FECHA_COMIENZA AND FECHA_TERMINA <> @FECHA_TERMINA AND " & _
                       "(FECHA_COMIENZA <= @FECHA_COMIENZA AND FECHA_TERMINA >= @FECHA_COMIENZA OR " & _
                       "FECHA_COMIENZA <= @FECHA_TERMINA AND FECHA_TERMINA >= @FECHA_TERMINA)"
            Using cmd As New SqlCommand(consulta, cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_COMIENZA", fecha_comienza)
                cmd.Parameters.AddWithValue("@FECHA_TERMINA", fecha_termina)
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
    ''' Both stored dates are cut to the day before comparing, so a leave ending 10 March at 08:00
    ''' still covers 10 March.
    ''' </summary>
    Public Shared Function EXISTE(ByVal legajo As String, ByVal fecha_jornada As Date) As Boolean

        Dim cantidad As Integer
        Dim consulta As String

        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT COUNT(*) FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO AND @FECHA_JORNADA >= CONVERT(DATE, FECHA_COMIENZA) AND " & _
                        "@FECHA_JORNADA <= CONVERT(DATE, FECHA_TERMINA)"
            Using cmd As New SqlClient.SqlCommand(consulta, cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", fecha_jornada)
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
    ''' Returns the code of a period covering the day, or mTipos.SHORT_VACIO when none does. Unlike
    ''' the one-date EXISTE, this compares full timestamps, so a day passed at midnight misses a
    ''' leave that starts at 09:00 that day. TOP 1 has no ORDER BY, so when periods overlap, which
    ''' code is returned is not fixed.
    ''' </summary>
    Public Shared Function SELECT_CODIGO(ByVal legajo As String, ByVal fecha_jornada As Date) As Short

        Dim consulta As String

        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT TOP 1 CODIGO_LICENCIA FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO AND @FECHA_JORNADA >= FECHA_COMIENZA AND " & _
                        "@FECHA_JORNADA <= FECHA_TERMINA"
            Using cmd As New SqlClient.SqlCommand(consulta, cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", fecha_jornada)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                If dr.Read Then
                    ' The Object is converted to Short on return, and a NULL CODIGO_LICENCIA fails
                    ' that conversion.
                    Return dr.Item(0)
                Else
                    Return mTipos.SHORT_VACIO
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when the employee has any leave period, whatever its dates.
    ''' </summary>
    Public Shared Function EXISTE_LEGAJO(ByVal legajo As String) As Boolean
        Dim cantidad As Integer
        Dim consulta As String

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT COUNT(*) FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO"
            Using cmd As New SqlCommand(consulta, cnn)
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

    ''' <summary>
    ''' An unknown REGISTRO removes nothing and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal registro As Integer)

        Using cmd As New SqlCommand("DELETE MOVIMIENTOS_LICENCIAS WHERE REGISTRO = @REGISTRO ", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Finds a period whose start, cut to the day, equals the given day, and returns the full start
    ''' timestamp including its time. With no match it returns Nothing, which for Date is the
    ''' default 01/01/0001 00:00. When several periods start that day, the first row read is used.
    ''' </summary>
    Public Shared Function SELECT_FECHA_COMIENZA(ByVal legajo As String, ByVal fecha_jornada As Date) As Date

        Dim consulta As String

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT FECHA_COMIENZA FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO AND CONVERT(DATE, FECHA_COMIENZA) = @FECHA_JORNADA"
            Using cmd As New SqlCommand(consulta, cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", fecha_jornada)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Date
                If dr.Read Then
                    resultado = Convert.ToDateTime(dr.Item(0))
                Else
                    resultado = Nothing
                End If
                dr.Close()
                Return resultado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the same filter on the start day as SELECT_FECHA_COMIENZA. The argument must therefore
    ''' be the day the leave begins, and the method returns that period's end timestamp, or the Date
    ''' default when nothing matches.
    ''' </summary>
    Public Shared Function SELECT_FECHA_TERMINA(ByVal legajo As String, ByVal fecha_jornada As Date) As Date
        Dim consulta As String

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            consulta = "SELECT FECHA_TERMINA FROM MOVIMIENTOS_LICENCIAS " & _
                       "WHERE LEGAJO = @LEGAJO AND CONVERT(DATE, FECHA_COMIENZA) = @FECHA_JORNADA"
            Using cmd As New SqlCommand(consulta, cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", fecha_jornada)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Date
                If dr.Read Then
                    resultado = Convert.ToDateTime(dr.Item(0))
                Else
                    resultado = Nothing
                End If
                dr.Close()
                Return resultado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The LEFT JOINs keep periods whose employee or code has no match, leaving NOMBRE or
    ''' DESCRIPCION_LICENCIA NULL. CODIGO_LICENCIA is joined to TABLA_LICENCIAS.CODIGO.
    ''' </summary>
    Public Shared CADENA_SELECT As String = "SELECT MOVIMIENTOS_LICENCIAS.*, TABLA_LEGAJOS.NOMBRE, " & _
                                            "TABLA_LICENCIAS.DESCRIPCION AS DESCRIPCION_LICENCIA " & _
                                            "FROM ((MOVIMIENTOS_LICENCIAS LEFT JOIN TABLA_LEGAJOS ON TABLA_LEGAJOS.LEGAJO = " & _
                                            "MOVIMIENTOS_LICENCIAS.LEGAJO) LEFT JOIN TABLA_LICENCIAS ON " & _
                                            "TABLA_LICENCIAS.CODIGO = MOVIMIENTOS_LICENCIAS.CODIGO_LICENCIA)"

End Class
