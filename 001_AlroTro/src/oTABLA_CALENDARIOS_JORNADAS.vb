' Stores one row per calendar code and day in TABLA_CALENDARIOS_JORNADAS, each optionally tied to
' a horario, together with that day's shift windows in TABLA_CALENDARIOS_TURNOS. The writes
' (CREATE, INSERT, UPDATE, DELETE) take a SqlTransaction owned by the caller, so a day row and its
' turn rows commit or roll back together. The reads each open their own short-lived connection and
' do not use that transaction. A horario code equal to mTipos.SHORT_VACIO is written as NULL, and
' the readers map NULL or a missing row back to SHORT_VACIO, so the marker round-trips.
Imports System.Data.SqlClient

Public Class oTABLA_CALENDARIOS_JORNADAS
  ''' <summary>
  ''' Base listing query. The LEFT JOINs keep days that have no horario, with COLOR coming back
  ''' NULL. DIA_SEMANA is the weekday number from DATEPART(dw), whose numbering follows the server's
  ''' DATEFIRST setting, and DESCRIPCION_DIA_SEMANA is the first two characters of that weekday's
  ''' description.
  ''' </summary>
  Public Shared SQL As String = "SELECT TABLA_HORARIOS.COLOR, TABLA_CALENDARIOS_JORNADAS.*, DATEPART(dw, TABLA_CALENDARIOS_JORNADAS.FECHA) AS DIA_SEMANA, " & _
    "LEFT(TIPOS_DIA_SEMANA.DESCRIPCION, 2) AS DESCRIPCION_DIA_SEMANA " & _
    "FROM TABLA_CALENDARIOS_JORNADAS LEFT JOIN TABLA_HORARIOS ON TABLA_HORARIOS.CODIGO = TABLA_CALENDARIOS_JORNADAS.CODIGO_HORARIO " & _
    " LEFT JOIN TIPOS_DIA_SEMANA ON TIPOS_DIA_SEMANA.TIPO = DATEPART(dw, TABLA_CALENDARIOS_JORNADAS.FECHA)"

  Public Shared Sub CREATE(ByVal trs As SqlTransaction)
    ' FECHA is DATE, so any time of day is dropped on storage. HORAS_MINIMAS and
    ' HORAS_EXTRAS_SIMPLES default to 0, which is what a newly inserted day holds because INSERT
    ' does not set them.
    Dim SQL As String = "CREATE TABLE TABLA_CALENDARIOS_JORNADAS (CODIGO INT NOT NULL, FECHA DATE NOT NULL, CODIGO_HORARIO INT, DESCRIPCION_HORARIO NVARCHAR(50), HORAS_MINIMAS REAL DEFAULT 0, HORAS_EXTRAS_SIMPLES REAL DEFAULT 0, DESCONTAR_MINUTOS SMALLINT, F_ALTA DATETIME, F_MODI DATETIME, USUARIO NVARCHAR(30))"
    Using cmd As New SqlCommand(SQL, trs.Connection, trs)
      cmd.ExecuteNonQuery()
    End Using

    ' The index on (CODIGO, FECHA) is not unique, so the table itself does not stop two rows for
    ' the same code and day.
    Using cmd As New SqlCommand("CREATE NONCLUSTERED INDEX IX_TABLA_CALENDARIOS_JORNADAS ON TABLA_CALENDARIOS_JORNADAS (CODIGO, FECHA)", trs.Connection, trs)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal codigo As Integer, ByVal fecha As DateTime, ByVal codigo_horario As Integer,
                           ByVal descripcion_horario As String, ByVal dtTURNOS As DataTable)
    ' Only the key, horario and audit columns are written. The hour columns take their defaults,
    ' and DESCONTAR_MINUTOS stays NULL until UPDATE sets it.
    Using cmd As New SqlCommand("INSERT INTO TABLA_CALENDARIOS_JORNADAS (CODIGO, FECHA, CODIGO_HORARIO, DESCRIPCION_HORARIO, F_ALTA, USUARIO) " & _
                                      "VALUES (@CODIGO, @FECHA, @CODIGO_HORARIO, @DESCRIPCION_HORARIO, @F_ALTA, @USUARIO)", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@CODIGO", codigo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      If codigo_horario <> mTipos.SHORT_VACIO Then
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", codigo_horario)
      Else
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", DBNull.Value)
      End If
      cmd.Parameters.AddWithValue("@DESCRIPCION_HORARIO", descripcion_horario)
      cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
      cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
      cmd.ExecuteNonQuery()
    End Using

    ' Each row of dtTURNOS must carry the six HORA_* columns as minute offsets plus DESCRIPCION.
    ' The offsets are added to fecha: with fecha at midnight, HORA_ENTRADA 480 gives 08:00 that
    ' day and 1500 gives 01:00 the next day. If fecha carried a time of day, the offset would be
    ' added to that time instead. An empty table inserts the day with no turns.
    For Each drTURNOS As DataRow In dtTURNOS.Rows
      Dim HORA_INICIA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_INICIA_ENTRADA")))
      Dim HORA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_ENTRADA")))
      Dim HORA_TERMINA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_TERMINA_ENTRADA")))
      Dim HORA_INICIA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_INICIA_SALIDA")))
      Dim HORA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_SALIDA")))
      Dim HORA_TERMINA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_TERMINA_SALIDA")))

      oTABLA_CALENDARIOS_TURNOS.INSERT(trs, codigo, fecha, drTURNOS.Item("DESCRIPCION").ToString,
       HORA_INICIA_ENTRADA, HORA_ENTRADA, HORA_TERMINA_ENTRADA, HORA_INICIA_SALIDA, HORA_SALIDA, HORA_TERMINA_SALIDA)
    Next
  End Sub

  ''' <summary>
  ''' Rewrites the horario and hour fields of an existing day and stamps F_MODI. It leaves the day's
  ''' rows in TABLA_CALENDARIOS_TURNOS unchanged, and a code and day with no row update nothing
  ''' without raising an error.
  ''' </summary>
  Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal codigo As Int16, ByVal fecha As Date, ByVal codigo_horario As Short, ByVal descripcion_horario As String, ByVal horas_minimas As Decimal, ByVal horas_extras_simples As Decimal, ByVal descontar_minutos As Short)
    Dim SQL As String = "UPDATE TABLA_CALENDARIOS_JORNADAS SET CODIGO_HORARIO = @CODIGO_HORARIO, DESCRIPCION_HORARIO = @DESCRIPCION_HORARIO, " & _
                        "HORAS_MINIMAS = @HORAS_MINIMAS, HORAS_EXTRAS_SIMPLES = @HORAS_EXTRAS_SIMPLES, DESCONTAR_MINUTOS = @DESCONTAR_MINUTOS, " & _
                        "F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO AND FECHA = @FECHA"
    Using cmd As New SqlCommand(SQL, trs.Connection, trs)
      cmd.Parameters.AddWithValue("@CODIGO", codigo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      If codigo_horario <> mTipos.SHORT_VACIO Then
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", codigo_horario)
      Else
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", DBNull.Value)
      End If
      cmd.Parameters.AddWithValue("@DESCRIPCION_HORARIO", descripcion_horario)
      cmd.Parameters.AddWithValue("@HORAS_MINIMAS", horas_minimas)
      cmd.Parameters.AddWithValue("@HORAS_EXTRAS_SIMPLES", horas_extras_simples)
      cmd.Parameters.AddWithValue("@DESCONTAR_MINUTOS", descontar_minutos)
      cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
      cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal codigo As Int32, ByVal fecha As Date)
    Using cmd As New SqlCommand("DELETE FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@CODIGO", codigo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      cmd.ExecuteNonQuery()
    End Using

    ' Turn rows for the same code and day are removed in the same transaction, so rolling back trs
    ' restores both tables.
    Using cmd As New SqlCommand("DELETE FROM TABLA_CALENDARIOS_TURNOS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@CODIGO", codigo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Counts matching rows rather than reading one, so it returns True for one or more rows of the
  ''' code and day.
  ''' </summary>
  Public Shared Function EXISTE(ByVal codigo As Integer, ByVal fecha As Date) As Boolean
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@CODIGO", codigo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        If CInt(cmd.ExecuteScalar) > 0 Then Return True
        Return False
      End Using
    End Using
  End Function

  Public Shared Function HORAS_MINIMAS(ByVal codigo As Short, ByVal fecha As Date) As Decimal
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT HORAS_MINIMAS FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@CODIGO", codigo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Dim valor As Decimal
        If dr.Read Then
          ' The REAL column comes back from the reader as a Single and is widened to Decimal here.
          valor = CDec(dr(0))
        Else
          ' Nothing for a Decimal is 0, so a missing day reads the same as the column default.
          valor = Nothing
        End If
        dr.Close()
        Return valor
      End Using
    End Using
  End Function

  Public Shared Function SELECT_HORAS_EXTRAS_SIMPLES(ByVal codigo As Short, ByVal fecha As Date) As Decimal
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT HORAS_EXTRAS_SIMPLES FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@CODIGO", codigo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Dim valor As Decimal
        If dr.Read Then
          valor = CDec(dr(0))
        Else
          ' As in HORAS_MINIMAS, a missing day returns 0.
          valor = Nothing
        End If
        dr.Close()
        Return valor
      End Using
    End Using
  End Function

  Public Shared ReadOnly Property CODIGO_HORARIO(ByVal codigo As Integer, ByVal fecha As Date) As Short
    Get
      Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
        cn.Open()
        Using cmd As New SqlCommand("SELECT CODIGO_HORARIO FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", cn)
          cmd.Parameters.AddWithValue("@CODIGO", codigo)
          cmd.Parameters.AddWithValue("@FECHA", fecha)
          Dim dr As SqlDataReader = cmd.ExecuteReader
          Dim valor As Short
          If dr.Read Then
            ' A day stored without a horario and a day not stored at all both return
            ' mTipos.SHORT_VACIO, so this value alone does not tell them apart.
            If dr(0) IsNot DBNull.Value Then
              valor = CShort(dr(0))
            Else
              valor = mTipos.SHORT_VACIO
            End If
          Else
            valor = mTipos.SHORT_VACIO
          End If
          dr.Close()
          Return valor
        End Using
      End Using
    End Get
  End Property

  Public Shared Function SELECT_COUNT() As Integer
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_CALENDARIOS_JORNADAS", cn)
        Return CInt(cmd.ExecuteScalar)
      End Using
    End Using
  End Function

  Public Shared ReadOnly Property DESCRIPCION_HORARIO(ByVal codigo As Short, ByVal fecha As Date) As String
    Get
      Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
        cn.Open()
        Using cmd As New SqlCommand("SELECT DESCRIPCION_HORARIO FROM TABLA_CALENDARIOS_JORNADAS WHERE CODIGO = @CODIGO AND FECHA = @FECHA", cn)
          cmd.Parameters.AddWithValue("@CODIGO", codigo)
          cmd.Parameters.AddWithValue("@FECHA", fecha)
          Dim dr As SqlDataReader = cmd.ExecuteReader
          Dim valor As String
          If dr.Read Then
            ' A NULL description and a missing day both give an empty string.
            If dr(0) IsNot DBNull.Value Then
              valor = dr(0).ToString
            Else
              valor = ""
            End If
          Else
            valor = ""
          End If
          dr.Close()
          Return valor
        End Using
      End Using
    End Get
  End Property
End Class
