' Keeps one row per legajo and date in TABLA_LEGAJOS_JORNADAS, optionally tied to a horario, plus
' that day's shift windows in TABLA_LEGAJOS_JORNADAS_TURNOS. Unlike the calendar counterpart,
' INSERT does not receive the turns from its caller. Within the same transaction it reads the
' horario's template turns from TABLA_HORARIOS_TURNOS and stamps each one onto the given date.
' Writes share the caller's SqlTransaction, so a day and its turns commit or roll back together,
' and the reads each open their own connection. An unset horario code is stored as NULL and read
' back as mTipos.SHORT_VACIO.
Imports System.Data.SqlClient

Public Class oTABLA_LEGAJOS_JORNADAS
  ''' <summary>
  ''' Same listing shape as the calendar query. Days without a horario are kept with a NULL COLOR,
  ''' and DIA_SEMANA follows the server's DATEFIRST setting.
  ''' </summary>
  Public Shared SQL As String = "SELECT TABLA_HORARIOS.COLOR, TABLA_LEGAJOS_JORNADAS.*, DATEPART(dw, TABLA_LEGAJOS_JORNADAS.FECHA) AS DIA_SEMANA, " & _
    "LEFT(TIPOS_DIA_SEMANA.DESCRIPCION, 2) AS DESCRIPCION_DIA_SEMANA " & _
    "FROM TABLA_LEGAJOS_JORNADAS LEFT JOIN TABLA_HORARIOS ON TABLA_HORARIOS.CODIGO = TABLA_LEGAJOS_JORNADAS.CODIGO_HORARIO " & _
    " LEFT JOIN TIPOS_DIA_SEMANA ON TIPOS_DIA_SEMANA.TIPO = DATEPART(dw, TABLA_LEGAJOS_JORNADAS.FECHA)"

  Public Shared Sub CREATE(ByVal trs As SqlTransaction)
    ' FECHA here is DATETIME, so the time part is kept. Every lookup by LEGAJO and FECHA therefore
    ' needs exactly the same date and time to match.
    Dim SQL As String = "
      CREATE TABLE TABLA_LEGAJOS_JORNADAS (
      LEGAJO NVARCHAR(12) NOT NULL, 
      FECHA DATETIME NOT NULL, 
      CODIGO_HORARIO INT, 
      DESCRIPCION_HORARIO NVARCHAR(50), 
      HORAS_MINIMAS REAL DEFAULT 0, 
      HORAS_EXTRAS_SIMPLES REAL DEFAULT 0, 
      DESCONTAR_MINUTOS SMALLINT, 
      F_ALTA DATETIME, 
      F_MODI DATETIME, 
      USUARIO NVARCHAR(30))"

    Using cmd As New SqlCommand(SQL, trs.Connection, trs)
      cmd.ExecuteNonQuery()
    End Using

    ' This is not a unique index, so duplicate legajo and date rows are not blocked by the table.
    Using cmd As New SqlCommand("CREATE NONCLUSTERED INDEX IX_TABLA_LEGAJOS_JORNADAS ON TABLA_LEGAJOS_JORNADAS (LEGAJO, FECHA)", trs.Connection, trs)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As DateTime, ByVal codigo_horario As Integer, ByVal descripcion_horario As String)
    Using cmd As New SqlCommand("INSERT INTO TABLA_LEGAJOS_JORNADAS (LEGAJO, FECHA, CODIGO_HORARIO, DESCRIPCION_HORARIO, F_ALTA, USUARIO) " & _
                                "VALUES (@LEGAJO, @FECHA, @CODIGO_HORARIO, @DESCRIPCION_HORARIO, @F_ALTA, @USUARIO)", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@LEGAJO", legajo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      ' On insert, the marker that stores a NULL horario is Integer.MinValue, not
      ' mTipos.SHORT_VACIO.
      If codigo_horario <> Integer.MinValue Then
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", codigo_horario)
      Else
        cmd.Parameters.AddWithValue("@CODIGO_HORARIO", DBNull.Value)
      End If
      cmd.Parameters.AddWithValue("@DESCRIPCION_HORARIO", descripcion_horario)
      cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
      cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
      cmd.ExecuteNonQuery()
    End Using

    'Traemos los turnos del maestro 
    Dim dtTURNOS As New DataTable
    Using da As New SqlDataAdapter("SELECT * FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = @CODIGO", trs.Connection)
      ' A command on a connection with an open local transaction must be enlisted in it, otherwise
      ' SqlClient refuses to run it. Enlisting also lets this read see horario data written
      ' earlier in trs that is not yet committed.
      da.SelectCommand.Transaction = trs
      ' The turns are looked up by the same codigo_horario just written. A code with no template
      ' turns gives an empty table, and the day is stored without turns.
      da.SelectCommand.Parameters.AddWithValue("@CODIGO", codigo_horario)
      da.Fill(dtTURNOS)
    End Using
    For Each drTURNOS As DataRow In dtTURNOS.Rows
      ' Template times are minutes added to fecha. With fecha at midnight, HORA_INICIA_ENTRADA 450
      ' and HORA_ENTRADA 480 become 07:30 and 08:00 that day, and a value of 1500 lands at 01:00
      ' the next day. CShort limits an offset to 32767 minutes.
      Dim HORA_INICIA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_INICIA_ENTRADA")))
      Dim HORA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_ENTRADA")))
      Dim HORA_TERMINA_ENTRADA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_TERMINA_ENTRADA")))
      Dim HORA_INICIA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_INICIA_SALIDA")))
      Dim HORA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_SALIDA")))
      Dim HORA_TERMINA_SALIDA = fecha.AddMinutes(CShort(drTURNOS.Item("HORA_TERMINA_SALIDA")))

      oTABLA_LEGAJOS_JORNADAS_TURNOS.INSERT(trs, legajo, fecha, drTURNOS.Item("DESCRIPCION").ToString,
       HORA_INICIA_ENTRADA, HORA_ENTRADA, HORA_TERMINA_ENTRADA, HORA_INICIA_SALIDA, HORA_SALIDA, HORA_TERMINA_SALIDA)
    Next
  End Sub

  ''' <summary>
  ''' tipo_horario is accepted but is not part of the statement. Only the day row changes; its turn
  ''' rows keep the times copied at insert, and matching no row is not an error.
  ''' </summary>
  Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date, ByVal tipo_horario As mTipos.TiposHorarioENUM, ByVal codigo_horario As Short, ByVal descripcion_horario As String, ByVal horas_minimas As Decimal, ByVal horas_extras_simples As Decimal, ByVal descontar_minutos As Short)
    Dim SQL As String = "UPDATE TABLA_LEGAJOS_JORNADAS SET CODIGO_HORARIO = @CODIGO_HORARIO, DESCRIPCION_HORARIO = @DESCRIPCION_HORARIO, " & _
                        "HORAS_MINIMAS = @HORAS_MINIMAS, HORAS_EXTRAS_SIMPLES = @HORAS_EXTRAS_SIMPLES, DESCONTAR_MINUTOS = @DESCONTAR_MINUTOS, " & _
                        "F_MODI = @F_MODI, USUARIO = @USUARIO WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA"
    Using cmd As New SqlCommand(SQL, trs.Connection, trs)
      cmd.Parameters.AddWithValue("@LEGAJO", legajo)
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

  Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date)
    Using cmd As New SqlCommand("DELETE FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@LEGAJO", legajo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      cmd.ExecuteNonQuery()
    End Using

    ' Deletes the turn rows in the same transaction, so a rollback restores both tables.
    Using cmd As New SqlCommand("DELETE FROM TABLA_LEGAJOS_JORNADAS_TURNOS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", trs.Connection, trs)
      cmd.Parameters.AddWithValue("@LEGAJO", legajo)
      cmd.Parameters.AddWithValue("@FECHA", fecha)
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Shared Function EXISTE(ByVal legajo As String, ByVal fecha As Date) As Boolean
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@LEGAJO", legajo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        ' Returns True for one or more matching rows.
        If CInt(cmd.ExecuteScalar) > 0 Then Return True
        Return False
      End Using
    End Using
  End Function

  Public Shared Function HORAS_MINIMAS(ByVal legajo As String, ByVal fecha As Date) As Decimal
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT HORAS_MINIMAS FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@LEGAJO", legajo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Dim valor As Decimal
        If dr.Read Then
          ' REAL comes back as a Single and is widened to Decimal. If no row is found, valor stays
          ' Nothing, which for a Decimal is 0.
          valor = CDec(dr(0))
        Else
          valor = Nothing
        End If
        dr.Close()
        Return valor
      End Using
    End Using
  End Function

  Public Shared Function SELECT_HORAS_EXTRAS_SIMPLES(ByVal legajo As String, ByVal fecha As Date) As Decimal
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT HORAS_EXTRAS_SIMPLES FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@LEGAJO", legajo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Dim valor As Decimal
        If dr.Read Then
          valor = CDec(dr(0))
        Else
          valor = Nothing
        End If
        dr.Close()
        Return valor
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Reads the same column as the CODIGO_HORARIO function below, with the same handling of NULL and
  ''' missing rows, but exposed as a property.
  ''' </summary>
  Public Shared ReadOnly Property LEGAJO_HORARIO(ByVal legajo As String, ByVal fecha As Date) As Short
    Get
      Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
        cn.Open()
        Using cmd As New SqlCommand("SELECT CODIGO_HORARIO FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
          cmd.Parameters.AddWithValue("@LEGAJO", legajo)
          cmd.Parameters.AddWithValue("@FECHA", fecha)
          Dim dr As SqlDataReader = cmd.ExecuteReader
          Dim valor As Short
          If dr.Read Then
            ' A NULL horario and a missing day both map to mTipos.SHORT_VACIO.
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
      Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_LEGAJOS_JORNADAS", cn)
        Return CInt(cmd.ExecuteScalar)
      End Using
    End Using
  End Function

  Public Shared ReadOnly Property DESCRIPCION_HORARIO(ByVal legajo As String, ByVal fecha As Date) As String
    Get
      Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
        cn.Open()
        Using cmd As New SqlCommand("SELECT DESCRIPCION_HORARIO FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
          cmd.Parameters.AddWithValue("@LEGAJO", legajo)
          cmd.Parameters.AddWithValue("@FECHA", fecha)
          ' A NULL description comes back as DBNull, whose ToString is an empty string.
          Return cmd.ExecuteScalar.ToString
        End Using
      End Using
    End Get
  End Property

  ''' <summary>
  ''' Function form of LEGAJO_HORARIO: a missing row or a NULL column returns mTipos.SHORT_VACIO.
  ''' </summary>
  Public Shared Function CODIGO_HORARIO(ByVal legajo As String, ByVal fecha As Date) As Short
    Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
      cn.Open()
      Using cmd As New SqlCommand("SELECT CODIGO_HORARIO FROM TABLA_LEGAJOS_JORNADAS WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA", cn)
        cmd.Parameters.AddWithValue("@LEGAJO", legajo)
        cmd.Parameters.AddWithValue("@FECHA", fecha)
        Dim dr As SqlDataReader = cmd.ExecuteReader
        Dim valor As Short
        If dr.Read Then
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
  End Function

End Class
