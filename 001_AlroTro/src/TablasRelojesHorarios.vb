''' <summary>
''' Reads and writes three SQL Server tables: clocks, schedules, and the timed entry/exit intervals
''' that belong to each schedule. Every write method takes a SqlTransaction and runs on that
''' transaction's connection, so the caller decides when to commit or roll back. Every lookup opens
''' its own connection from CADENA_CONEXION_SQLSERVER and closes it before returning. Saving or
''' replacing a schedule writes its header row in oTABLA_HORARIOS, then passes each DataTable row to
''' oTABLA_HORARIOS_TURNOS.INSERT inside the same transaction. Times are whole minutes from
''' midnight, and Integer.MinValue or Short.MinValue stand for "no value" in both directions.
''' </summary>
Public Class oTABLA_RELOJES

    ''' <summary>
    ''' The LEFT JOIN keeps clocks whose TIPO_RELOJ has no match in TIPOS_RELOJ; for those rows
    ''' DESCRIPCION_TIPO_RELOJ comes back NULL.
    ''' </summary>
    Public Const SQL As String = "SELECT TABLA_RELOJES.*, TIPOS_RELOJ.DESCRIPCION AS DESCRIPCION_TIPO_RELOJ FROM TABLA_RELOJES LEFT JOIN TIPOS_RELOJ ON TIPOS_RELOJ.TIPO = TABLA_RELOJES.TIPO_RELOJ"

    Public Shared Sub CREATE(trs As SqlClient.SqlTransaction)

        ' CODIGO is the clustered primary key, so INSERT with a code that already exists fails
        ' inside the caller's transaction; EXISTE can check for the code beforehand.
        Dim sql As String = "CREATE TABLE TABLA_RELOJES (CODIGO SMALLINT NOT NULL, DESCRIPCION NVARCHAR(50), " &
                                                          "TIPO_RELOJ SMALLINT, IP NVARCHAR(30), PUERTO INT, F_ALTA DATETIME, F_MODI DATETIME, USUARIO NVARCHAR(30), " &
                                                          "CONSTRAINT PK_TABLA_RELOJES PRIMARY KEY CLUSTERED (CODIGO))"
        Using cmd As New SqlClient.SqlCommand(sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The caller supplies the code, since nothing here generates clock codes. Setting puerto to
    ''' Integer.MinValue means "no port".
    ''' </summary>
    Public Shared Sub INSERT(trs As SqlClient.SqlTransaction, codigo As Short, descripcion As String, ip As String, puerto As Integer, tipo_reloj As mTipos.TiposRelojENUM)

        Using cmd As New SqlClient.SqlCommand("INSERT INTO TABLA_RELOJES (CODIGO, DESCRIPCION, TIPO_RELOJ, IP, PUERTO, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @TIPO_RELOJ, @IP, @PUERTO, @F_ALTA, @USUARIO)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            ' The enum is stored in the SMALLINT TIPO_RELOJ column and comes back as a plain Short
            ' through the TIPO_RELOJ property.
            cmd.Parameters.AddWithValue("@TIPO_RELOJ", tipo_reloj)
            cmd.Parameters.AddWithValue("@IP", ip)
            ' Integer.MinValue is the in-memory marker for a missing port and is written as NULL;
            ' the PUERTO property turns NULL back into Integer.MinValue, so the value survives a
            ' round trip.
            If puerto <> Integer.MinValue Then
                cmd.Parameters.AddWithValue("@PUERTO", puerto)
            Else
                cmd.Parameters.AddWithValue("@PUERTO", DBNull.Value)
            End If

            ' F_ALTA takes the client machine's local clock, not the server's; UPDATE leaves this
            ' column alone and sets F_MODI instead.
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' Overwrites every editable column, so passing Integer.MinValue clears a stored port to NULL.
    ''' An unknown code matches zero rows and raises no error.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlClient.SqlTransaction, codigo As Short, descripcion As String, ip As String, puerto As Integer, tipo_reloj As mTipos.TiposRelojENUM)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_RELOJES SET DESCRIPCION = @DESCRIPCION, TIPO_RELOJ = @TIPO_RELOJ, IP = @IP, PUERTO = @PUERTO, F_MODI = @F_MODI, USUARIO = @USUARIO " &
                                                   "WHERE CODIGO = @CODIGO", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@TIPO_RELOJ", tipo_reloj)
            cmd.Parameters.AddWithValue("@IP", ip)
            If puerto <> Integer.MinValue Then
                cmd.Parameters.AddWithValue("@PUERTO", puerto)
            Else
                cmd.Parameters.AddWithValue("@PUERTO", DBNull.Value)
            End If
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' Removes only the clock row; nothing else in this document refers to TABLA_RELOJES by code.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlClient.SqlTransaction, codigo As Short)

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' Runs on a fresh connection outside any transaction, so it sees only data visible to a new
    ''' session.
    ''' </summary>
    Public Shared Function EXISTE(codigo As Short) As Boolean

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", cn)

                cmd.Parameters.AddWithValue("@CODIGO", codigo)

                If CInt(cmd.ExecuteScalar) > 0 Then
                    Return True
                Else
                    Return False
                End If

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Returns "" both when the code does not exist and when DESCRIPCION is NULL, because
    ''' DBNull.ToString yields an empty string.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(codigo As Short) As String
        Get
            Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()

                Using cmd As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", cn)

                    cmd.Parameters.AddWithValue("@CODIGO", codigo)

                    ' The reader is closed explicitly before returning; the Using blocks then
                    ' dispose the command and close the connection.
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As String

                    If dr.Read Then
                        resultado = dr(0).ToString
                    Else
                        resultado = ""
                    End If

                    dr.Close()

                    Return resultado

                End Using

            End Using

        End Get
    End Property
    ''' <summary>
    ''' Same lookup pattern as DESCRIPCION: a missing row and a NULL IP both come back as "".
    ''' </summary>
    Public Shared ReadOnly Property IP(codigo As Short) As String
        Get
            Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()

                Using cmd As New SqlClient.SqlCommand("SELECT IP FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", cn)

                    cmd.Parameters.AddWithValue("@CODIGO", codigo)

                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As String

                    If dr.Read Then
                        resultado = dr(0).ToString
                    Else
                        resultado = ""
                    End If

                    dr.Close()

                    Return resultado

                End Using

            End Using

        End Get
    End Property
    Public Shared ReadOnly Property PUERTO(codigo As Short) As Integer
        Get
            Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()

                Using cmd As New SqlClient.SqlCommand("SELECT PUERTO FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", cn)

                    cmd.Parameters.AddWithValue("@CODIGO", codigo)

                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As Integer

                    ' AndAlso short-circuits, so dr(0) is only read when a row exists, and CInt is
                    ' only reached for a non-NULL port.
                    If dr.Read AndAlso dr(0) IsNot DBNull.Value Then
                        resultado = CInt(dr(0))
                    Else
                        ' Integer.MinValue, the "no port" that INSERT stores as NULL, also when the
                        ' clock code does not exist.
                        resultado = Integer.MinValue
                    End If

                    dr.Close()

                    Return resultado

                End Using

            End Using

        End Get
    End Property
    ''' <summary>
    ''' Short.MinValue is the result for an unknown clock code.
    ''' </summary>
    Public Shared ReadOnly Property TIPO_RELOJ(codigo As Short) As Short
        Get
            Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()

                Using cmd As New SqlClient.SqlCommand("SELECT TIPO_RELOJ FROM TABLA_RELOJES WHERE CODIGO = @CODIGO", cn)

                    cmd.Parameters.AddWithValue("@CODIGO", codigo)

                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As Short

                    If dr.Read Then
                        ' CShort converts the SMALLINT value that the row holds.
                        resultado = CShort(dr(0))
                    Else
                        resultado = Short.MinValue
                    End If

                    dr.Close()

                    Return resultado

                End Using

            End Using

        End Get
    End Property
    ''' <summary>
    ''' Counts all clock rows; an empty table returns 0.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_RELOJES", cn)
                Return CInt(cmd.ExecuteScalar)
            End Using

        End Using

    End Function

End Class
''' <summary>
''' Holds the intervals of each schedule, many rows per CODIGO. A row is identified by CODIGO
''' together with HORA_ENTRADA, and each HORA_* column is minutes from midnight.
''' </summary>
Public Class oTABLA_HORARIOS_TURNOS
    ''' <summary>
    ''' Adds HH:MM text columns built from the minute counts. Example: HORA_ENTRADA 485 gives
    ''' CAST(485/60) = 8, and STR pads it right-justified, LTRIM strips the padding, and '00'+'8'
    ''' cut to the right 2 characters gives '08'. 485 - 8*60 = 5 gives '05', so the result is
    ''' '08:05'.
    ''' </summary>
    Public Shared ReadOnly Property SQL() As String
        Get
            Return "SELECT TABLA_HORARIOS_TURNOS.*, RIGHT('00' + LTRIM(STR(CAST (HORA_ENTRADA / 60 AS INT))), 2) + ':'  + RIGHT('00' + LTRIM(STR(HORA_ENTRADA - CAST (HORA_ENTRADA / 60 AS INT) * 60)), 2) AS HH_ENTRADA, " &
                   "RIGHT('00' + LTRIM(STR(CAST (HORA_SALIDA / 60 AS INT))), 2) + ':'  + RIGHT('00' + LTRIM(STR(HORA_SALIDA - CAST (HORA_SALIDA / 60 AS INT) * 60)), 2) AS HH_SALIDA FROM TABLA_HORARIOS_TURNOS"
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other two tables there is no primary key. The nonclustered index on CODIGO allows
    ''' the several interval rows that share one schedule code.
    ''' </summary>
    Public Shared Sub CREATE(trs As SqlClient.SqlTransaction)

        Dim sql As String = "CREATE TABLE TABLA_HORARIOS_TURNOS (CODIGO INT NOT NULL, DESCRIPCION NVARCHAR(50), HORA_ENTRADA SMALLINT, HORA_INICIA_ENTRADA SMALLINT, HORA_TERMINA_ENTRADA SMALLINT, " &
                                                                "HORA_SALIDA SMALLINT, HORA_INICIA_SALIDA SMALLINT, HORA_TERMINA_SALIDA SMALLINT, F_ALTA DATETIME, F_MODI DATETIME, USUARIO NVARCHAR(30))"
        Using cmd As New SqlClient.SqlCommand(sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        Using cmd As New SqlClient.SqlCommand("CREATE NONCLUSTERED INDEX IX_TABLA_HORARIOS_INTERVALOS ON TABLA_HORARIOS_TURNOS (CODIGO)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Inserts one interval exactly as given, with no overlap or ordering check; EXISTE is the
    ''' overlap test. oTABLA_HORARIOS.INSERT and UPDATE call this once per DataTable row.
    ''' </summary>
    Public Shared Sub INSERT(trs As SqlClient.SqlTransaction, codigo As Integer, descripcion As String, hora_entrada As Short, hora_inicia_entrada As Short, hora_termina_entrada As Short,
                             hora_salida As Short, hora_inicia_salida As Short, hora_termina_salida As Short)

        Using cmd As New SqlClient.SqlCommand("INSERT INTO TABLA_HORARIOS_TURNOS (CODIGO, DESCRIPCION, HORA_ENTRADA, HORA_INICIA_ENTRADA, HORA_TERMINA_ENTRADA, HORA_SALIDA, HORA_INICIA_SALIDA, HORA_TERMINA_SALIDA, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @HORA_ENTRADA, @HORA_INICIA_ENTRADA, @HORA_TERMINA_ENTRADA, @HORA_SALIDA, @HORA_INICIA_SALIDA, @HORA_TERMINA_SALIDA, @F_ALTA, @USUARIO)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.Parameters.AddWithValue("@HORA_INICIA_ENTRADA", hora_inicia_entrada)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_ENTRADA", hora_termina_entrada)
            cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
            cmd.Parameters.AddWithValue("@HORA_INICIA_SALIDA", hora_inicia_salida)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_SALIDA", hora_termina_salida)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' hora_entrada_actual locates the row by its current entry time, while hora_entrada may change
    ''' that entry time. Any row sharing the same CODIGO and entry time is updated too.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlClient.SqlTransaction, codigo As Integer, descripcion As String, hora_entrada_actual As Short, hora_entrada As Short, hora_inicia_entrada As Short, hora_termina_entrada As Short,
                             hora_salida As Short, hora_inicia_salida As Short, hora_termina_salida As Short)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_HORARIOS_TURNOS SET DESCRIPCION = @DESCRIPCION, HORA_ENTRADA = @HORA_ENTRADA, HORA_INICIA_ENTRADA = @HORA_INICIA_ENTRADA, HORA_TERMINA_ENTRADA = @HORA_TERMINA_ENTRADA, HORA_SALIDA = @HORA_SALIDA, HORA_INICIA_SALIDA = @HORA_INICIA_SALIDA, HORA_TERMINA_SALIDA = @HORA_TERMINA_SALIDA, " &
                                                "F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO AND HORA_ENTRADA = @HORA_ENTRADA_ACTUAL", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA_ACTUAL", hora_entrada_actual)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.Parameters.AddWithValue("@HORA_INICIA_ENTRADA", hora_inicia_entrada)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_ENTRADA", hora_termina_entrada)
            cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
            cmd.Parameters.AddWithValue("@HORA_INICIA_SALIDA", hora_inicia_salida)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_SALIDA", hora_termina_salida)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Closed-interval overlap test within one schedule. Example: stored 480–960 and the query
    ''' 900–1000 gives 480 &lt;= 1000 and 960 &gt;= 900, so it returns True. A query of 960–1000
    ''' also overlaps, because touching endpoints count.
    ''' </summary>
    Public Shared Function EXISTE(codigo As Integer, hora_entrada As Short, hora_salida As Short) As Boolean

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)

            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = @CODIGO AND HORA_ENTRADA <= @HORA_SALIDA AND HORA_SALIDA >= @HORA_ENTRADA", cn)

                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
                cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)

                If CInt(cmd.ExecuteScalar) > 0 Then
                    Return True
                Else
                    Return False
                End If

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Deletes the intervals of one schedule that start at the given minute; other intervals of the
    ''' same code stay.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlClient.SqlTransaction, codigo As Integer, hora_entrada As Short)

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = @CODIGO AND HORA_ENTRADA = @HORA_ENTRADA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Uses the same overlap condition as EXISTE but has no CODIGO filter, so it matches intervals
    ''' of any schedule. TOP 1 has no ORDER BY to pick among several matches. It returns "" when
    ''' nothing overlaps or DESCRIPCION is NULL.
    ''' </summary>
    Public Shared Function DESCRIPCION(intervalo_entrada As Short, intervalo_salida As Short) As String

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT TOP 1 DESCRIPCION FROM TABLA_HORARIOS_TURNOS WHERE HORA_ENTRADA <= @HORA_SALIDA AND HORA_SALIDA >= @HORA_ENTRADA", cn)

                cmd.Parameters.AddWithValue("@HORA_ENTRADA", intervalo_entrada)
                cmd.Parameters.AddWithValue("@HORA_SALIDA", intervalo_salida)

                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As String

                If dr.Read Then
                    resultado = dr(0).ToString
                Else
                    resultado = ""
                End If

                dr.Close()

                Return resultado

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Same search as DESCRIPCION but returns the matching row's entry minute, or Short.MinValue
    ''' when no interval overlaps.
    ''' </summary>
    Public Shared Function HORA_ENTRADA(intervalo_entrada As Short, intervalo_salida As Short) As Short

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT TOP 1 HORA_ENTRADA FROM TABLA_HORARIOS_TURNOS WHERE HORA_ENTRADA <= @HORA_SALIDA AND HORA_SALIDA >= @HORA_ENTRADA", cn)

                cmd.Parameters.AddWithValue("@HORA_ENTRADA", intervalo_entrada)
                cmd.Parameters.AddWithValue("@HORA_SALIDA", intervalo_salida)

                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Short

                If dr.Read Then
                    resultado = CShort(dr(0))
                Else
                    resultado = Short.MinValue
                End If

                dr.Close()

                Return resultado

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Same search again, returning the matching row's exit minute, or Short.MinValue when none
    ''' overlaps.
    ''' </summary>
    Public Shared Function HORA_SALIDA(intervalo_entrada As Short, intervalo_salida As Short) As Short

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT TOP 1 HORA_SALIDA FROM TABLA_HORARIOS_TURNOS WHERE HORA_ENTRADA <= @HORA_SALIDA AND HORA_SALIDA >= @HORA_ENTRADA", cn)

                cmd.Parameters.AddWithValue("@HORA_ENTRADA", intervalo_entrada)
                cmd.Parameters.AddWithValue("@HORA_SALIDA", intervalo_salida)

                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Short

                If dr.Read Then
                    resultado = CShort(dr(0))
                Else
                    resultado = Short.MinValue
                End If

                dr.Close()

                Return resultado

            End Using

        End Using

    End Function

End Class
''' <summary>
''' Holds the schedule header rows: description and color keyed by CODIGO, with their intervals kept
''' in TABLA_HORARIOS_TURNOS under the same code. INSERT, UPDATE and DELETE keep both tables in step
''' within one transaction.
''' </summary>
Public Class oTABLA_HORARIOS
    Public Shared SQL As String = "SELECT TABLA_HORARIOS.* FROM TABLA_HORARIOS"

    Public Shared Sub CREATE(trs As SqlClient.SqlTransaction)

        ' CODIGO is the clustered primary key; INSERT below generates the code itself.
        Dim sql As String = "CREATE TABLE TABLA_HORARIOS (CODIGO INT NOT NULL, DESCRIPCION NVARCHAR(50), COLOR INT, F_ALTA DATETIME, F_MODI DATETIME, USUARIO NVARCHAR(30), " &
                                                          "CONSTRAINT PK_TABLA_JORNADAS PRIMARY KEY CLUSTERED (CODIGO))"
        Using cmd As New SqlClient.SqlCommand(sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Generates the next code as MAX+1 inside the transaction. It writes the header, then one
    ''' interval row per DataTable row, and returns the new code. dtTURNOS needs the columns
    ''' DESCRIPCION and the six HORA_* columns. A NULL in any HORA_* column makes CShort throw, and
    ''' the transaction is left for the caller to roll back.
    ''' </summary>
    Public Shared Function INSERT(trs As SqlClient.SqlTransaction, descripcion As String, color As Integer, dtTURNOS As DataTable) As Integer

        Dim codigo As Integer

        ' Example: with existing codes 1, 2 and 5, MAX is 5, so the new schedule gets 6. Gaps left
        ' by deleted codes are not reused.
        Using cmd As New SqlClient.SqlCommand("SELECT MAX(CODIGO) FROM TABLA_HORARIOS", trs.Connection, trs)
            Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
            If dr.Read Then
                ' MAX over an empty table returns one row holding NULL, so the first schedule gets
                ' code 1.
                If dr(0) IsNot DBNull.Value Then
                    codigo = CInt(dr(0)) + 1
                Else
                    codigo = 1
                End If
            Else
                codigo = 1
            End If
            dr.Close()
        End Using

        Using cmd As New SqlClient.SqlCommand("INSERT INTO TABLA_HORARIOS (CODIGO, DESCRIPCION, COLOR, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @COLOR, @F_ALTA, @USUARIO)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@COLOR", color)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

        ' Interval rows are written only after the header exists, and they reuse the generated
        ' code.
        For Each dTurno As DataRow In dtTURNOS.Rows
            oTABLA_HORARIOS_TURNOS.INSERT(trs, codigo, dTurno("DESCRIPCION").ToString, CShort(dTurno("HORA_ENTRADA")), CShort(dTurno("HORA_INICIA_ENTRADA")), CShort(dTurno("HORA_TERMINA_ENTRADA")), CShort(dTurno("HORA_SALIDA")), CShort(dTurno("HORA_INICIA_SALIDA")), CShort(dTurno("HORA_TERMINA_SALIDA")))
        Next

        Return codigo

    End Function

    ''' <summary>
    ''' The header columns are overwritten in place, but the intervals are replaced wholesale. All
    ''' rows for the code are deleted, then dtTURNOS is inserted again, so an empty DataTable leaves
    ''' the schedule with no intervals.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlClient.SqlTransaction, codigo As Integer, descripcion As String, color As Integer, dtTURNOS As DataTable)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_HORARIOS SET DESCRIPCION = @DESCRIPCION, COLOR = @COLOR, F_MODI = @F_MODI, USUARIO = @USUARIO " &
                                                   "WHERE CODIGO = @CODIGO", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@COLOR", color)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", AlroTro.USUARIO)

            cmd.ExecuteNonQuery()
        End Using

        ' This delete has to run before the loop below; otherwise it would also remove the rows
        ' just inserted.
        Using cmd As New SqlClient.SqlCommand("DELETE FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

        For Each dTurno As DataRow In dtTURNOS.Rows
            oTABLA_HORARIOS_TURNOS.INSERT(trs, codigo, dTurno("DESCRIPCION").ToString, CShort(dTurno("HORA_ENTRADA")), CShort(dTurno("HORA_INICIA_ENTRADA")), CShort(dTurno("HORA_TERMINA_ENTRADA")), CShort(dTurno("HORA_SALIDA")), CShort(dTurno("HORA_INICIA_SALIDA")), CShort(dTurno("HORA_TERMINA_SALIDA")))
        Next

    End Sub

    ''' <summary>
    ''' Removes the header and all its intervals; both deletes join the caller's transaction, so
    ''' they commit or roll back together.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlClient.SqlTransaction, codigo As Integer)

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TABLA_HORARIOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' Checks only the header table, on a fresh connection outside any transaction.
    ''' </summary>
    Public Shared Function EXISTE(codigo As Integer) As Boolean

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)

            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_HORARIOS WHERE CODIGO = @CODIGO", cn)

                cmd.Parameters.AddWithValue("@CODIGO", codigo)

                If CInt(cmd.ExecuteScalar) > 0 Then
                    Return True
                Else
                    Return False
                End If

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Integer.MinValue covers both an unknown code and a NULL COLOR, so callers cannot tell the
    ''' two apart from the result.
    ''' </summary>
    Public Shared Function COLOR(codigo As Integer) As Integer

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COLOR FROM TABLA_HORARIOS WHERE CODIGO = @CODIGO", cn)

                cmd.Parameters.AddWithValue("@CODIGO", codigo)

                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Integer

                If dr.Read Then
                    If dr(0) IsNot DBNull.Value Then
                        resultado = CInt(dr(0))
                    Else
                        resultado = Integer.MinValue
                    End If
                Else
                    resultado = Integer.MinValue
                End If

                dr.Close()

                Return resultado

            End Using

        End Using

    End Function
    ''' <summary>
    ''' Unlike the other lookups there is no empty-string fallback. With no matching row
    ''' ExecuteScalar returns Nothing and ToString throws, so EXISTE is the check for a code. A NULL
    ''' description still yields "".
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(codigo As Integer) As String
        Get
            Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()

                Using cmd As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TABLA_HORARIOS WHERE CODIGO = @CODIGO", cn)
                    cmd.Parameters.AddWithValue("@CODIGO", codigo)
                    Return cmd.ExecuteScalar.ToString
                End Using

            End Using
        End Get
    End Property
    ''' <summary>
    ''' Counts header rows only; interval rows in TABLA_HORARIOS_TURNOS are not included.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer

        Using cn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()

            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_HORARIOS", cn)
                Return CInt(cmd.ExecuteScalar)
            End Using

        End Using

    End Function
End Class
