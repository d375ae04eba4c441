Imports System.Data.SqlClient

''' <summary>
''' The shift rows of each employee day, several per LEGAJO and FECHA, as TABLA_CALENDARIOS_TURNOS
''' holds them for a calendar day.
''' </summary>
Public Class oTABLA_LEGAJOS_JORNADAS_TURNOS

    ''' <summary>
    ''' Several rows may share one LEGAJO and FECHA, one per shift, so the table has no primary key
    ''' and duplicates are not rejected. CREATE TABLE and the index run on trs, so a rollback
    ''' removes both.
    ''' </summary>
    Public Shared Sub [CREATE](ByVal trs As SqlTransaction)

        ' The shift hours are DATETIME values holding a full date and time, not the SMALLINT
        ' minutes since midnight that TABLA_HORARIOS_TURNOS stores.
        Dim cadena As String = "CREATE TABLE TABLA_LEGAJOS_JORNADAS_TURNOS " _
            & "(LEGAJO NVARCHAR(12) NOT NULL, " _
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

        Using cmd As SqlCommand = New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' Must run after the table exists. The key order lets lookups seek by LEGAJO alone or by
        ' LEGAJO and FECHA, with each day's shifts kept in HORA_ENTRADA order.
        Using cmd As SqlCommand = New SqlCommand("CREATE NONCLUSTERED INDEX IX_TABLA_LEGAJOS_JORNADAS_TURNOS_INTERVALOS ON TABLA_LEGAJOS_JORNADAS_TURNOS (LEGAJO, FECHA, HORA_ENTRADA)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Adds one shift row with no overlap or duplicate check, so calling it twice with the same
    ''' values stores two rows. Parameters bind by name, so their order here need not match the
    ''' column list.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date, ByVal descripcion As String, ByVal hora_inicia_entrada As Date, ByVal hora_entrada As Date, ByVal hora_termina_entrada As Date, ByVal hora_inicia_salida As Date, ByVal hora_salida As Date, ByVal hora_termina_salida As Date)

        Using cmd As SqlCommand = New SqlCommand("INSERT INTO TABLA_LEGAJOS_JORNADAS_TURNOS (LEGAJO, FECHA, DESCRIPCION, HORA_INICIA_ENTRADA, HORA_ENTRADA, HORA_TERMINA_ENTRADA, HORA_INICIA_SALIDA, HORA_SALIDA, HORA_TERMINA_SALIDA, F_ALTA, USUARIO) VALUES (@LEGAJO, @FECHA, @DESCRIPCION, @HORA_INICIA_ENTRADA, @HORA_ENTRADA, @HORA_TERMINA_ENTRADA, @HORA_INICIA_SALIDA, @HORA_SALIDA, @HORA_TERMINA_SALIDA, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            ' FECHA is a DATE column, so any time part in fecha is dropped when stored.
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@HORA_INICIA_ENTRADA", hora_inicia_entrada)
            cmd.Parameters.AddWithValue("@HORA_ENTRADA", hora_entrada)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_ENTRADA", hora_termina_entrada)
            cmd.Parameters.AddWithValue("@HORA_INICIA_SALIDA", hora_inicia_salida)
            cmd.Parameters.AddWithValue("@HORA_SALIDA", hora_salida)
            cmd.Parameters.AddWithValue("@HORA_TERMINA_SALIDA", hora_termina_salida)
            ' F_ALTA comes from the client clock. F_MODI is left NULL on insert.
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

End Class
