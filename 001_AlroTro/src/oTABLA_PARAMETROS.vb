''' <summary>
''' Keeps the program's global settings in the single-row SQL Server table TABLA_PARAMETROS. CREATE
''' builds the table inside the caller's transaction and seeds it at once through INSERT, so the
''' table does not start out empty. Each setting has a reader and a writer. Each reader opens its
''' own connection from CADENA_CONEXION_SQLSERVER and takes the first row returned. Each writer runs
''' on the caller's SqlTransaction and, having no WHERE clause, changes every row, so the table is
''' expected to hold one row, which COUNT lets callers check. On an empty table the readers return
''' an empty string, zero or False.
''' </summary>
Public Class oTABLA_PARAMETROS

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        ' The column types decide what the readers convert from: REAL comes back as Single,
        ' TIME(7) as TimeSpan, TINYINT as Byte and BIT as Boolean. NOMBRE_EMPRESA is the only NOT
        ' NULL column.
        Dim sSQL As String = "CREATE TABLE TABLA_PARAMETROS (NOMBRE_EMPRESA NVARCHAR(50) NOT NULL, REDONDEO_HORAS REAL, HORAS_EXTRAS_MINIMAS REAL, HORA_NOCHE_DESDE TIME(7), HORA_NOCHE_HASTA TIME(7), HORA_SABADO_DESCANSO_COMIENZA TIME(7), TOLERANCIA_ENTRADA SMALLINT, TOLERANCIA_SALIDA SMALLINT, TIPO_ALGORITMO_FLEXIBLE TINYINT, REDUCIR_JORNADA_FINSEMANA BIT, F_ALTA DATETIME, F_MODI DATETIME, USUARIO NVARCHAR(30))"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        'Inicia la Tabla con valores predeterminados.
        INSERT(trs, "")

    End Sub

    ''' <summary>
    ''' Adds a row of fixed defaults, taking only the company name from the caller. Calling it when
    ''' a row already exists creates a second row. Every UPDATE below would then change both rows,
    ''' and the readers, which have no ORDER BY, could return either one.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal nombre_empresa As String)

        Dim sSQL As String = "INSERT INTO TABLA_PARAMETROS (NOMBRE_EMPRESA, REDONDEO_HORAS, HORAS_EXTRAS_MINIMAS, HORA_NOCHE_DESDE, HORA_NOCHE_HASTA, HORA_SABADO_DESCANSO_COMIENZA, TOLERANCIA_ENTRADA, TOLERANCIA_SALIDA, TIPO_ALGORITMO_FLEXIBLE, REDUCIR_JORNADA_FINSEMANA, F_ALTA) VALUES (@NOMBRE_EMPRESA, @REDONDEO_HORAS, @HORAS_EXTRAS_MINIMAS, @HORA_NOCHE_DESDE, @HORA_NOCHE_HASTA, @HORA_SABADO_DESCANSO_COMIENZA, @TOLERANCIA_ENTRADA, @TOLERANCIA_SALIDA, @TIPO_ALGORITMO_FLEXIBLE, @REDUCIR_JORNADA_FINSEMANA, @F_ALTA)"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)

            cmd.Parameters.AddWithValue("@NOMBRE_EMPRESA", nombre_empresa)
            ' Both rounding values start at 0.5, sent as a Double into the REAL columns.
            cmd.Parameters.AddWithValue("@REDONDEO_HORAS", 0.5)
            cmd.Parameters.AddWithValue("@HORAS_EXTRAS_MINIMAS", 0.5)
            ' The night window runs from 21:00 to 06:00, so its start is later than its end and it
            ' crosses midnight. For example, 02:00 is inside the window even though it is earlier
            ' than the 21:00 start.
            cmd.Parameters.AddWithValue("@HORA_NOCHE_DESDE", TimeSpan.Parse("21:00"))
            cmd.Parameters.AddWithValue("@HORA_NOCHE_HASTA", TimeSpan.Parse("06:00"))
            cmd.Parameters.AddWithValue("@HORA_SABADO_DESCANSO_COMIENZA", TimeSpan.Parse("13:00"))
            cmd.Parameters.AddWithValue("@TOLERANCIA_ENTRADA", 0)
            cmd.Parameters.AddWithValue("@TOLERANCIA_SALIDA", 0)
            ' The enum goes into the TINYINT column as its underlying numeric value.
            cmd.Parameters.AddWithValue("@TIPO_ALGORITMO_FLEXIBLE", mTipos.TiposAlgoritmosFlexibleENUM.Inteligente)
            cmd.Parameters.AddWithValue("@REDUCIR_JORNADA_FINSEMANA", False)
            ' F_ALTA records the local insertion time; F_MODI and USUARIO stay NULL.
            cmd.Parameters.AddWithValue("@F_ALTA", DateTime.Now)
            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Nothing is turned into an empty string because the column is NOT NULL. The statement has no
    ''' WHERE, so it renames every row.
    ''' </summary>
    Public Shared Sub UPDATE_NOMBRE_EMPERSA(ByVal trs As SqlClient.SqlTransaction, ByVal nombre As String)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET NOMBRE_EMPRESA = @NOMBRE_EMPRESA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@NOMBRE_EMPRESA", If(nombre, ""))
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Opens a new connection on every access, so the read takes no part in any caller's
    ''' transaction. Returns an empty string when the table has no row.
    ''' </summary>
    Public Shared ReadOnly Property NOMBRE_EMPRESA As String
        Get
            Dim cAux3 As String
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT NOMBRE_EMPRESA FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        cAux3 = rs.Item(0).ToString
                    Else
                        cAux3 = ""
                    End If
                    rs.Close()

                End Using
            End Using
            Return cAux3
        End Get
    End Property

    ''' <summary>
    ''' The TIME value arrives as a TimeSpan, becomes text (for example "21:00:00") and is parsed
    ''' back. With no row the result stays TimeSpan.Zero. A NULL column turns into an empty string,
    ''' which TimeSpan.Parse rejects with an exception.
    ''' </summary>
    Public Shared ReadOnly Property HORA_NOCHE_DESDE As TimeSpan
        Get
            Dim cAux3 As TimeSpan
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT HORA_NOCHE_DESDE FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader

                    If rs.Read Then
                        cAux3 = TimeSpan.Parse(rs.Item(0).ToString)
                    End If
                    rs.Close()

                End Using
            End Using
            Return cAux3
        End Get
    End Property

    ''' <summary>
    ''' Nothing compares this value with HORA_NOCHE_HASTA, since a start later than the end is the
    ''' normal midnight-crossing case.
    ''' </summary>
    Public Shared Sub UPDATE_HORA_NOCHE_DESDE(ByVal trs As SqlClient.SqlTransaction, ByVal hora_noche_desde As TimeSpan)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET HORA_NOCHE_DESDE = @HORA_NOCHE_DESDE", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@HORA_NOCHE_DESDE", hora_noche_desde)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Writes the end of the night window to every row, within the caller's transaction.
    ''' </summary>
    Public Shared Sub UPDATE_HORA_NOCHE_HASTA(ByVal trs As SqlClient.SqlTransaction, ByVal hora_noche_hasta As TimeSpan)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET HORA_NOCHE_HASTA = @HORA_NOCHE_HASTA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@HORA_NOCHE_HASTA", hora_noche_hasta)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Uses the same text round trip as HORA_NOCHE_DESDE. With the seeded defaults this returns
    ''' 06:00, which is earlier than the start.
    ''' </summary>
    Public Shared ReadOnly Property HORA_NOCHE_HASTA As TimeSpan
        Get
            Dim cAux3 As TimeSpan
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT HORA_NOCHE_HASTA FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        cAux3 = TimeSpan.Parse(rs.Item(0).ToString)
                    End If
                    rs.Close()

                End Using
            End Using
            Return cAux3
        End Get
    End Property

    ''' <summary>
    ''' Read the same way as the night times; returns TimeSpan.Zero when the table is empty.
    ''' </summary>
    Public Shared ReadOnly Property HORA_SABADO_DESCANSO_COMIENZA As TimeSpan
        Get
            Dim cAux3 As TimeSpan
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT HORA_SABADO_DESCANSO_COMIENZA FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        cAux3 = TimeSpan.Parse(rs.Item(0).ToString)
                    End If
                    rs.Close()

                End Using
            End Using
            Return cAux3
        End Get
    End Property

    ''' <summary>
    ''' ExecuteScalar returns COUNT(*) as a boxed Integer, which is converted implicitly. A result
    ''' other than 1 means the writers and readers are not working on a single row.
    ''' </summary>
    Public Shared ReadOnly Property COUNT As Integer
        Get
            Dim cAux3 As Integer
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_PARAMETROS", cnn)

                    cAux3 = cmd.ExecuteScalar

                End Using
            End Using
            Return cAux3
        End Get
    End Property

    ''' <summary>
    ''' The REAL column comes back as a Single and is converted to Decimal implicitly, so the seeded
    ''' 0.5 reads as 0.5D. With no row the result is 0; a NULL value fails the conversion.
    ''' </summary>
    Public Shared ReadOnly Property HORAS_EXTRAS_MINIMAS As Decimal
        Get
            Dim nAux As Decimal
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT HORAS_EXTRAS_MINIMAS FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        nAux = rs.Item(0)
                    End If
                    rs.Close()

                End Using
            End Using
            Return nAux
        End Get
    End Property

    ''' <summary>
    ''' Writes the Saturday time to every row, within the caller's transaction.
    ''' </summary>
    Public Shared Sub UPDATE_HORA_SABADO_DESCANSO_COMIENZA(ByVal trs As SqlClient.SqlTransaction, ByVal hora As TimeSpan)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET HORA_SABADO_DESCANSO_COMIENZA = @HORA_SABADO_DESCANSO_COMIENZA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@HORA_SABADO_DESCANSO_COMIENZA", hora)
            cmd.ExecuteNonQuery()
        End Using

    End Sub
    ''' <summary>
    ''' The SMALLINT arrives as an Int16 and is assigned directly. Seeded as 0, and also 0 when the
    ''' table is empty.
    ''' </summary>
    Public Shared ReadOnly Property TOLERANCIA_ENTRADA As Int16
        Get
            Dim nAux As Int16
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT TOLERANCIA_ENTRADA FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        nAux = rs.Item(0)
                    End If
                    rs.Close()

                End Using
            End Using
            Return nAux
        End Get
    End Property

    ''' <summary>
    ''' Same read as TOLERANCIA_ENTRADA, for the exit column.
    ''' </summary>
    Public Shared ReadOnly Property TOLERANCIA_SALIDA As Int16
        Get
            Dim nAux As Int16
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT TOLERANCIA_SALIDA FROM TABLA_PARAMETROS", cnn)

                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        nAux = rs.Item(0)
                    End If
                    rs.Close()

                End Using
            End Using
            Return nAux
        End Get
    End Property

    ''' <summary>
    ''' The Int16 parameter matches the SMALLINT column, so only values from -32768 to 32767 can
    ''' reach it.
    ''' </summary>
    Public Shared Sub UPDATE_TOLERANCIA_ENTRADA(ByVal trs As SqlClient.SqlTransaction, ByVal tolerancia_entrada As Int16)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET TOLERANCIA_ENTRADA = @TOLERANCIA_ENTRADA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@TOLERANCIA_ENTRADA", tolerancia_entrada)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Sub UPDATE_TOLERANCIA_SALIDA(ByVal trs As SqlClient.SqlTransaction, ByVal tolerancia_salida As Int16)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET TOLERANCIA_SALIDA = @TOLERANCIA_SALIDA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@TOLERANCIA_SALIDA", tolerancia_salida)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' ExecuteScalar returns the TINYINT as a Byte, which is converted implicitly to the enum. An
    ''' empty table yields Nothing, which converts to the enum's zero value.
    ''' </summary>
    Public Shared Function SELECT_TIPO_ALGORITMO_FLEXIBLE() As mTipos.TiposAlgoritmosFlexibleENUM

        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT TIPO_ALGORITMO_FLEXIBLE FROM TABLA_PARAMETROS", cnn)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    Public Shared Sub UPDATE_TIPO_ALGORITMO_FLEXIBLE(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposAlgoritmosFlexibleENUM)

        ' The enum is joined into the SQL text, and VB's & operator writes its numeric value. For
        ' example, a member with value 2 produces SET TIPO_ALGORITMO_FLEXIBLE = 2.
        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET TIPO_ALGORITMO_FLEXIBLE = " & tipo, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The REAL value arrives as a Single and is converted to Decimal. An empty table yields
    ''' Nothing, which is returned as 0.
    ''' </summary>
    Public Shared Function SELECT_REDONDEO_HORAS() As Decimal
        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT REDONDEO_HORAS FROM TABLA_PARAMETROS", cnn)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The Decimal is stored in a REAL column, so only single-precision accuracy is kept.
    ''' </summary>
    Public Shared Sub UPDATE_REDONDEO_HORAS(ByVal trs As SqlClient.SqlTransaction, ByVal redondeo_horas_extras As Decimal)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET REDONDEO_HORAS = @REDONDEO_HORAS", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REDONDEO_HORAS", redondeo_horas_extras)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The Boolean maps to the BIT column; every row is changed.
    ''' </summary>
    Public Shared Sub UPDATE_REDUCIR_JORNADA_FINSEMANA(ByVal trs As SqlClient.SqlTransaction, ByVal reducir_jornada_finsemana As Boolean)

        Using cmd As New SqlClient.SqlCommand("UPDATE TABLA_PARAMETROS SET REDUCIR_JORNADA_FINSEMANA = @REDUCIR_JORNADA_FINSEMANA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REDUCIR_JORNADA_FINSEMANA", reducir_jornada_finsemana)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' An empty table yields Nothing, which converts to False.
    ''' </summary>
    Public Shared Function SELECT_REDUCIR_JORNADA_FINSEMANA() As Boolean
        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT REDUCIR_JORNADA_FINSEMANA FROM TABLA_PARAMETROS", cnn)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

End Class
