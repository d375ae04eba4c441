' Creates and maintains four SQL Server tables: shift calendars, calendars, areas and licences.
' There is one class per table, and each shared method wraps one fixed, parameterised SQL
' statement. Methods that create or change data take an open SqlTransaction and run on its
' connection, so the caller opens the connection, begins the transaction, calls any mix of CREATE,
' INSERT, UPDATE and DELETE, then commits or rolls back. Read methods such as EXISTE, SELECT_COUNT
' and the SELECT_ helpers instead open their own connection from Module1.CADENA_CONEXION_SQLSERVER
' and dispose it before returning, so they run outside any transaction the caller holds. Every
' insert stamps F_ALTA and every update stamps F_MODI with the local clock, together with the
' USUARIO value in scope.
Imports System.Data.SqlClient

''' <summary>
''' Rows are matched by CODIGO, FECHA and HORA_ENTRADA together, since UPDATE, DELETE and the index
''' all use that triple while the table has no primary key. One calendar code can therefore hold
''' several shifts on the same date.
''' </summary>
Public Class oTABLA_CALENDARIOS_TURNOS
    ''' <summary>
    ''' Builds the string on each read, so unlike the SQL field of oTABLA_CALENDARIOS it cannot be
    ''' reassigned by other code.
    ''' </summary>
    Public Shared ReadOnly Property SQL() As String
        Get
            Return "SELECT TABLA_CALENDARIOS_TURNOS.* FROM TABLA_CALENDARIOS_TURNOS"
        End Get
    End Property

    ''' <summary>
    ''' Both statements run inside trs, so a rollback undoes the table and its index together. If
    ''' the table already exists, the first ExecuteNonQuery throws and the index statement is never
    ''' reached.
    ''' </summary>
    Public Shared Sub [CREATE](ByVal trs As SqlTransaction)

        Dim cadena As String = "CREATE TABLE TABLA_CALENDARIOS_TURNOS " _
            & "(CODIGO INT NOT NULL, " _
            & "FECHA DATE, " _
            & "DESCRIPCION NVARCHAR(50), " _
            & "HORA_INICIA_ENTRADA DATETIME, " _
            & "HORA_ENTRADA DATETIME, " _
            & "HORA_TERMINA_ENTRADA DATETIME, " _
            & "HORA_INICIA_SALIDA DATETIME, " _
            & "HORA_SALIDA DATETIME, " _
            & "HORA_TERMINA_SALIDA DATETIME, " _
            & "F_ALTA DATETIME, " _
            & "F_MODI DATETIME, " _
            & "USUARIO NVARCHAR(30))"

        ' The command is given both the connection and the transaction, because SqlClient refuses
        ' to run a command on a connection with a pending local transaction unless the command is
        ' enlisted in it.
        Using cmd As SqlCommand = New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' The index is not unique, so repeated (CODIGO, FECHA, HORA_ENTRADA) triples are accepted,
        ' and UPDATE or DELETE on such a triple affect every copy.
        Using cmd As SqlCommand = New SqlCommand("CREATE NONCLUSTERED INDEX IX_TABLA_CALENDARIOS_JORNADAS_INTERVALOS ON TABLA_CALENDARIOS_TURNOS (CODIGO, FECHA, HORA_ENTRADA)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' F_MODI stays NULL on insert and is only set by UPDATE. No overlap check happens here, so a
    ''' caller that needs disjoint shifts has to call EXISTE before inserting.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal codigo As Integer, ByVal fecha As Date, ByVal descripcion As String, ByVal hora_inicia_entrada As Date, ByVal hora_entrada As Date, ByVal hora_termina_entrada As Date, ByVal hora_inicia_salida As Date, ByVal hora_salida As Date, ByVal hora_termina_salida As Date)

        Using cmd As SqlCommand = New SqlCommand("INSERT INTO TABLA_CALENDARIOS_TURNOS (CODIGO, FECHA, DESCRIPCION, HORA_INICIA_ENTRADA, HORA_ENTRADA, HORA_TERMINA_ENTRADA, HORA_INICIA_SALIDA, HORA_SALIDA, HORA_TERMINA_SALIDA, F_ALTA, USUARIO) VALUES (@CODIGO, @FECHA, @DESCRIPCION, @HORA_INICIA_ENTRADA, @HORA_ENTRADA, @HORA_TERMINA_ENTRADA, @HORA_INICIA_SALIDA, @HORA_SALIDA, @HORA_TERMINA_SALIDA, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORA_INICIA_ENTRADA", hora_inicia_entrada)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_ENTRADA", hora_termina_entrada)
            cmd.Parameters.AddWithValue("@HORA_INICIA_SALIDA", hora_inicia_salida)
            cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_SALIDA", hora_termina_salida)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' hora_entrada_anterior locates the row because HORA_ENTRADA itself may be changed. For
    ''' example, to move a shift from 08:00 to 09:00, pass 08:00 as the old value and 09:00 as
    ''' hora_entrada. CODIGO and FECHA serve only for matching and cannot be changed here. If
    ''' nothing matches, no row is updated and no error is raised.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal codigo As Integer, ByVal fecha As Date, ByVal descripcion As String, ByVal hora_entrada_anterior As Date, ByVal hora_inicia_entrada As Date, ByVal hora_entrada As Date, ByVal hora_termina_entrada As Date, ByVal hora_inicia_salida As Date, ByVal hora_salida As Date, ByVal hora_termina_salida As Date)

        Using cmd As SqlCommand = New SqlCommand("UPDATE TABLA_CALENDARIOS_TURNOS SET DESCRIPCION = @DESCRIPCION, HORA_INICIA_ENTRADA = @HORA_INICIA_ENTRADA, HORA_ENTRADA = @HORA_ENTRADA, HORA_TERMINA_ENTRADA = @HORA_TERMINA_ENTRADA, HORA_INICIA_SALIDA = @HORA_INICIA_SALIDA, HORA_SALIDA = @HORA_SALIDA, HORA_TERMINA_SALIDA = @HORA_TERMINA_SALIDA, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO AND FECHA = @FECHA AND HORA_ENTRADA = @HORA_ENTRADA_ANTERIOR", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORA_INICIA_ENTRADA", hora_inicia_entrada)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_ENTRADA", hora_termina_entrada)

            cmd.Parameters.AddWithValue("@HORA_INICIA_SALIDA", hora_inicia_salida)
            cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_SALIDA", hora_termina_salida)

            cmd.Parameters.AddWithValue("@HORA_ENTRADA_ANTERIOR", hora_entrada_anterior)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Counts shifts of the same calendar and date whose interval overlaps hora_entrada to
    ''' hora_salida, with both ends inclusive. Example: a stored 08:00–12:00 shift checked against
    ''' 12:00–16:00 gives 08:00 &lt;= 16:00 and 12:00 &gt;= 12:00, so it returns True, meaning
    ''' shifts that only touch count as overlapping.
    ''' </summary>
    Public Shared Function EXISTE(ByVal codigo As Integer, ByVal fecha As Date, ByVal hora_entrada As Date, ByVal hora_salida As Date) As Boolean

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_CALENDARIOS_TURNOS WHERE CODIGO = @CODIGO AND FECHA = @FECHA AND HORA_ENTRADA <= @HORA_SALIDA AND HORA_SALIDA >= @HORA_ENTRADA", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
                cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    Return True
                End If
            End Using
        End Using

        Return False

    End Function


    ''' <summary>
    ''' Removes every row matching the triple. HORA_ENTRADA must equal the stored DATETIME exactly,
    ''' including any date part the Date value carries.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal codigo As Integer, ByVal fecha As Date, ByVal hora_entrada As Date)

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_CALENDARIOS_TURNOS WHERE CODIGO = @CODIGO AND FECHA = @FECHA AND HORA_ENTRADA = @HORA_ENTRADA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.ExecuteNonQuery()
        End Using

    End Sub
  
End Class

''' <summary>
''' Each calendar has a CODIGO primary key generated by INSERT. Its shifts in
''' TABLA_CALENDARIOS_TURNOS share that CODIGO, which is how DELETE finds and removes them.
''' </summary>
Public Class oTABLA_CALENDARIOS

    ''' <summary>
    ''' The inner join leaves out any calendar whose TIPO_HORA_FIN_SEMANA has no matching TIPO row,
    ''' and exposes that type's DESCRIPCION as DESCRIPCION_TIPO_HORA_FIN_SEMANA. As a public shared
    ''' field rather than a read-only property, any code can overwrite it for the whole process.
    ''' </summary>
    Public Shared SQL As String = "SELECT TABLA_CALENDARIOS.*, TIPOS_HORA_FIN_SEMANA.DESCRIPCION AS DESCRIPCION_TIPO_HORA_FIN_SEMANA FROM TABLA_CALENDARIOS INNER JOIN TIPOS_HORA_FIN_SEMANA ON TIPOS_HORA_FIN_SEMANA.TIPO = TABLA_CALENDARIOS.TIPO_HORA_FIN_SEMANA"


    ''' <summary>
    ''' FERIADOS_HORAS_EXTRAS defaults to 0, which is the value every row created by INSERT ends up
    ''' with, because neither INSERT nor UPDATE writes that column.
    ''' </summary>
    Public Shared Sub [CREATE](ByVal trs As SqlTransaction)

        Dim cadena As String = "CREATE TABLE TABLA_CALENDARIOS " _
            & "(CODIGO INT NOT NULL, " _
            & "DESCRIPCION NVARCHAR(50), " _
            & "HORAS_NORMALES REAL, " _
            & "HORAS_EXTRAS_SIMPLES REAL, " _
            & "TOPE_HORAS_EXTRAS REAL, " _
            & "DESCONTAR_MINUTOS SMALLINT, " _
            & "TIPO_HORA_FIN_SEMANA TINYINT, " _
            & "FERIADOS_HORAS_EXTRAS BIT DEFAULT 0, " _
            & "F_ALTA DATETIME, " _
            & "F_MODI DATETIME, " _
            & "USUARIO NVARCHAR(30), " _
            & "CONSTRAINT PK_TABLA_CALENDARIOS PRIMARY KEY CLUSTERED (CODIGO))"

        Using cmd As SqlCommand = New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Assigns the next code as MAX(CODIGO) + 1, read inside trs, inserts the row and returns that
    ''' code. Example: with codes 1, 2 and 7 present the new code is 8. Gaps left by deleted
    ''' calendars are not reused.
    ''' </summary>
    Public Shared Function INSERT(ByVal trs As SqlTransaction, ByVal descripcion As String, ByVal horas_normales As Decimal, ByVal horas_extras_simples As Decimal, ByVal tope_horas_extras As Decimal, ByVal descontar_minutos As Short, ByVal tipo_hora_fin_semana As mTipos.TiposHoraFinSemanaENUM) As Integer

        Dim codigo As Integer

        ' On an empty table MAX yields one row holding NULL, which the DBNull branch turns into 1.
        ' The outer Else only covers a read that returns no row at all.
        Using cmd_obtener_codigo As SqlCommand = New SqlCommand("SELECT MAX(CODIGO) FROM TABLA_CALENDARIOS", trs.Connection, trs)
            Dim dr As SqlDataReader = cmd_obtener_codigo.ExecuteReader()
            If dr.Read Then
                If dr(0) IsNot DBNull.Value Then
                    codigo = CInt(dr(0)) + 1
                Else
                    codigo = 1
                End If
            Else
                codigo = 1
            End If
            ' The reader has to be closed before the INSERT below runs on the same connection,
            ' since SqlClient normally allows only one open reader per connection.
            dr.Close()
        End Using

        Using cmd As SqlCommand = New SqlCommand("INSERT INTO TABLA_CALENDARIOS (CODIGO, DESCRIPCION, HORAS_NORMALES, HORAS_EXTRAS_SIMPLES, TOPE_HORAS_EXTRAS, DESCONTAR_MINUTOS, TIPO_HORA_FIN_SEMANA, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @HORAS_NORMALES, @HORAS_EXTRAS_SIMPLES, @TOPE_HORAS_EXTRAS, @DESCONTAR_MINUTOS, @TIPO_HORA_FIN_SEMANA, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            ' Decimal hours are written into REAL columns, so stored values are single-precision
            ' floating point and may not read back exactly as passed.
            cmd.Parameters.AddWithValue("@HORAS_NORMALES", horas_normales)
            cmd.Parameters.AddWithValue("@HORAS_EXTRAS_SIMPLES", horas_extras_simples)
            cmd.Parameters.AddWithValue("@TOPE_HORAS_EXTRAS", tope_horas_extras)
            cmd.Parameters.AddWithValue("@DESCONTAR_MINUTOS", descontar_minutos)
            cmd.Parameters.AddWithValue("@TIPO_HORA_FIN_SEMANA", tipo_hora_fin_semana)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

        Return codigo

    End Function

    ''' <summary>
    ''' Overwrites every editable column of the calendar with this codigo. An unknown code updates
    ''' nothing and raises no error. CODIGO and FERIADOS_HORAS_EXTRAS keep their current values.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal codigo As Integer, ByVal descripcion As String, ByVal horas_normales As Decimal, ByVal horas_extras_simples As Decimal, ByVal tope_horas_extras As Decimal, ByVal descontar_minutos As Short, ByVal tipo_hora_fin_semana As mTipos.TiposHoraFinSemanaENUM)

        Using cmd As SqlCommand = New SqlCommand("UPDATE TABLA_CALENDARIOS SET DESCRIPCION = @DESCRIPCION, HORAS_NORMALES = @HORAS_NORMALES, HORAS_EXTRAS_SIMPLES = @HORAS_EXTRAS_SIMPLES, TOPE_HORAS_EXTRAS = @TOPE_HORAS_EXTRAS, DESCONTAR_MINUTOS = @DESCONTAR_MINUTOS, TIPO_HORA_FIN_SEMANA = @TIPO_HORA_FIN_SEMANA, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORAS_NORMALES", horas_normales)
            cmd.Parameters.AddWithValue("@HORAS_EXTRAS_SIMPLES", horas_extras_simples)
            cmd.Parameters.AddWithValue("@TOPE_HORAS_EXTRAS", tope_horas_extras)
            cmd.Parameters.AddWithValue("@DESCONTAR_MINUTOS", descontar_minutos)
            cmd.Parameters.AddWithValue("@TIPO_HORA_FIN_SEMANA", tipo_hora_fin_semana)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Deletes the calendar, then every row with the same CODIGO in TABLA_CALENDARIOS_JORNADAS and
    ''' TABLA_CALENDARIOS_TURNOS, all within trs so the three deletes commit or roll back as one
    ''' unit. If a later delete throws, the earlier ones remain pending in trs until the caller
    ''' rolls back.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal codigo As Integer)

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_CALENDARIOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_CALENDARIOS_TURNOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Returns True when at least one calendar row has this CODIGO, checked on a fresh connection.
    ''' </summary>
    Public Shared Function EXISTE(ByVal codigo As Integer, ByVal fecha As Date) As Boolean

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_CALENDARIOS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    Return True
                End If
            End Using
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Counts all calendars. Returning from inside the Using blocks still disposes the command and
    ''' the connection.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_CALENDARIOS", cnn)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns HORAS_NORMALES for the calendar, or Decimal.MinValue when that column is NULL. When
    ''' no calendar has the code, Read is False and the function returns 0, the default of its
    ''' return variable. Callers can spot a NULL setting by comparing the result with
    ''' Decimal.MinValue.
    ''' </summary>
    Public Shared Function SELECT_HORAS_MINIMAS(ByVal codigo As Integer) As Decimal

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT HORAS_NORMALES FROM TABLA_CALENDARIOS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read Then
                    If Not dr(0) Is DBNull.Value Then
                        SELECT_HORAS_MINIMAS = CDec(dr(0))
                    Else
                        SELECT_HORAS_MINIMAS = Decimal.MinValue
                    End If
                End If
                dr.Close()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Reads the FERIADOS_HORAS_EXTRAS flag, which is 0 for rows created by INSERT. When no
    ''' calendar matches, ExecuteScalar returns Nothing and CBool converts that to False.
    ''' </summary>
    Public Shared Function SELECT_FERIADOS_LABORALBES(ByVal codigo As Integer) As Boolean

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT FERIADOS_HORAS_EXTRAS FROM TABLA_CALENDARIOS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                Return CBool(cmd.ExecuteScalar())
            End Using
        End Using

    End Function

End Class

''' <summary>
''' Areas are keyed by a text code of up to 10 characters chosen by the caller, unlike calendars,
''' whose codes are generated.
''' </summary>
Public Class oTABLA_AREAS

    Public Shared ReadOnly Property CADENA_SELECT() As String
        Get
            Return "SELECT * FROM TABLA_AREAS"
        End Get
    End Property

    Public Shared Sub [CREATE](ByVal trs As SqlTransaction)

        Dim cadena As String = "CREATE TABLE TABLA_AREAS " _
            & "(CODIGO NVARCHAR(10) NOT NULL, " _
            & "DESCRIPCION NVARCHAR(50), " _
            & "F_ALTA DATETIME, " _
            & "F_MODI DATETIME, " _
            & "USUARIO NVARCHAR(30), " _
            & "CONSTRAINT PK_TABLA_AREAS PRIMARY KEY CLUSTERED (CODIGO))"

        Using cmd As SqlCommand = New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The caller supplies the code. Inserting one that already exists violates PK_TABLA_AREAS, and
    ''' the SqlException reaches the caller, who can call EXISTE first to avoid it.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal codigo As String, ByVal descripcion As String)

        Using cmd As SqlCommand = New SqlCommand("INSERT INTO TABLA_AREAS (CODIGO, DESCRIPCION, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Only DESCRIPCION and the audit columns change. The code is the match key and cannot be
    ''' renamed through this method.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal codigo As String, ByVal descripcion As String)

        Using cmd As SqlCommand = New SqlCommand("UPDATE TABLA_AREAS SET DESCRIPCION = @DESCRIPCION, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Deletes the area row alone. An unknown code affects no rows and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal codigo As String)

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_AREAS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Function EXISTE(ByVal codigo As String) As Boolean

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_AREAS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    Return True
                End If
            End Using
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Returns an empty string both when no area has the code and when its DESCRIPCION is NULL,
    ''' since DBNull.ToString yields an empty string. The result therefore cannot tell those two
    ''' cases apart.
    ''' </summary>
    Public Shared Function SELECT_DESCRIPCION(ByVal codigo As String) As String

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT DESCRIPCION FROM TABLA_AREAS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read Then
                    SELECT_DESCRIPCION = dr(0).ToString
                Else
                    SELECT_DESCRIPCION = ""
                End If
                dr.Close()
            End Using
        End Using

    End Function

    Public Shared Function SELECT_COUNT() As Integer

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_AREAS", cnn)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using

    End Function
    
End Class

''' <summary>
''' Licences are keyed by a SMALLINT code chosen by the caller and carry an ACUMULA_AUSENCIAS flag.
''' The parameterised properties below query the database on every access and cache nothing.
''' </summary>
Public Class oTABLA_LICENCIAS

    ''' <summary>
    ''' Same audit columns as the other tables. ACUMULA_AUSENCIAS has no DEFAULT here, so INSERT
    ''' always supplies it explicitly.
    ''' </summary>
    Public Shared Sub [CREATE](ByVal trs As SqlTransaction)

        Dim cadena As String = "CREATE TABLE TABLA_LICENCIAS " _
            & "(CODIGO SMALLINT NOT NULL, " _
            & "DESCRIPCION NVARCHAR(50), " _
            & "ACUMULA_AUSENCIAS BIT, " _
            & "F_ALTA DATETIME, " _
            & "F_MODI DATETIME, " _
            & "USUARIO NVARCHAR(30), " _
            & "CONSTRAINT PK_TABLA_LICENCIAS PRIMARY KEY CLUSTERED (CODIGO))"

        Using cmd As SqlCommand = New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared ReadOnly Property CADENA_SELECT() As String
        Get
            Return "SELECT * FROM TABLA_LICENCIAS"
        End Get
    End Property

    ''' <summary>
    ''' The code ranges over Short, -32768 to 32767, matching SMALLINT. Reusing an existing code
    ''' violates PK_TABLA_LICENCIAS and the SqlException reaches the caller.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal codigo As Short, ByVal descripcion As String, ByVal acumula_ausencias As Boolean)

        Using cmd As SqlCommand = New SqlCommand("INSERT INTO TABLA_LICENCIAS (CODIGO, DESCRIPCION, ACUMULA_AUSENCIAS, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @ACUMULA_AUSENCIAS, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@ACUMULA_AUSENCIAS", acumula_ausencias)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Changes description and flag for the given code. An unknown code updates nothing and raises
    ''' no error.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal codigo As Short, ByVal descripcion As String, ByVal acumula_ausencias As Boolean)

        Using cmd As SqlCommand = New SqlCommand("UPDATE TABLA_LICENCIAS SET DESCRIPCION = @DESCRIPCION, ACUMULA_AUSENCIAS = @ACUMULA_AUSENCIAS, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@ACUMULA_AUSENCIAS", acumula_ausencias)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal codigo As Short)

        Using cmd As SqlCommand = New SqlCommand("DELETE FROM TABLA_LICENCIAS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Returns True when a licence with this code exists, checked on its own connection.
    ''' </summary>
    Public Shared Function EXISTE(ByVal codigo As Short) As Boolean

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_LICENCIAS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    Return True
                End If
            End Using
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Read-only property that opens a connection on each read. It returns an empty string for an
    ''' unknown code or a NULL description, the same as the areas version.
    ''' </summary>
    Public Shared ReadOnly Property SELECT_DESCRIPCION(ByVal codigo As Short) As String
        Get
            Dim descripcion As String
            Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As SqlCommand = New SqlCommand("SELECT DESCRIPCION FROM TABLA_LICENCIAS WHERE CODIGO = @CODIGO", cnn)
                    cmd.Parameters.AddWithValue("@CODIGO", codigo)
                    Dim dr = cmd.ExecuteReader
                    If dr.Read Then
                        descripcion = dr(0).ToString
                    Else
                        descripcion = ""
                    End If
                    dr.Close()
                End Using
            End Using
            Return descripcion
        End Get
    End Property

    ''' <summary>
    ''' Precondition: the code must exist and its flag must be non-NULL. Otherwise reading dr(0)
    ''' after a failed Read, or converting DBNull with CBool, raises an exception to the caller.
    ''' </summary>
    Public Shared ReadOnly Property ACUMULA_AUSENCIAS(ByVal codigo As Short) As Boolean
        Get
            Dim acumula As Boolean
            Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As SqlCommand = New SqlCommand("SELECT ACUMULA_AUSENCIAS FROM TABLA_LICENCIAS WHERE CODIGO = @CODIGO", cnn)
                    cmd.Parameters.AddWithValue("@CODIGO", codigo)
                    Dim dr As SqlDataReader = cmd.ExecuteReader
                    dr.Read()
                    acumula = CBool(dr(0))
                    dr.Close()
                End Using
            End Using
            Return acumula
        End Get
    End Property

    ''' <summary>
    ''' Counts all licences on a fresh connection, which is disposed even though Return exits from
    ''' inside the Using blocks.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer

        Using cnn As SqlConnection = New SqlConnection(Module1.CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("SELECT COUNT(*) FROM TABLA_LICENCIAS", cnn)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using

    End Function

End Class
