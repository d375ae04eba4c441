' Reads and writes punch records in MOVIMIENTOS_FICHADAS. Each record has its own REGISTRO key,
' but most lookups go by the pair LEGAJO and FECHA_HORA. Inserts, updates, deletes and property
' setters run on the caller's SqlTransaction. Lookups and property getters open a separate
' connection from CADENA_CONEXION_SQLSERVER, so they run outside that transaction. Every write
' stamps USUARIO and either F_ALTA or F_MODI. INSERT picks the next REGISTRO itself and returns it
' to the caller.
Imports System.Data.SqlClient

Public Class oMOVIMIENTOS_FICHADAS

    ''' <summary>
    ''' Every join is a LEFT JOIN, so a punch whose legajo or type codes have no matching row still
    ''' appears, with NULL descriptions. The setter discards any value assigned to it.
    ''' </summary>
    Public Shared Property [SQL] As String
        Get
            ' The weekday join depends on the server's DATEFIRST setting. With DATEFIRST 7, for
            ' example, Sunday is 1, so TIPOS_DIA_SEMANA.TIPO has to follow that numbering.
            Return "SELECT MOVIMIENTOS_FICHADAS.*, 
            TIPOS_DIA_SEMANA.DESCRIPCION AS DESCRIPCION_DIA_SEMANA, 
            TABLA_LEGAJOS.NOMBRE, 
            TABLA_CONVENIOS.DESCRIPCION AS DESCRIPCION_CONVENIO, 
            TABLA_RELOJES.DESCRIPCION AS DESCRIPCION_RELOJ, 
            TIPOS_FICHADA.DESCRIPCION AS DESCRIPCION_TIPO_FICHADA, 
            TIPOS_REGISTRO_FICHADA.DESCRIPCION AS DESCRIPCION_TIPO_REGISTRO, 
            TIPOS_APAREO_FICHADA.DESCRIPCION AS DESCRIPCION_TIPO_APAREO 
            FROM MOVIMIENTOS_FICHADAS 
            LEFT JOIN TABLA_LEGAJOS ON TABLA_LEGAJOS.LEGAJO = MOVIMIENTOS_FICHADAS.LEGAJO 
            LEFT JOIN TABLA_CONVENIOS ON TABLA_CONVENIOS.CODIGO = TABLA_LEGAJOS.CODIGO_CONVENIO
            LEFT JOIN TABLA_RELOJES ON TABLA_RELOJES.CODIGO = TABLA_LEGAJOS.CODIGO_RELOJ 
            LEFT JOIN TIPOS_REGISTRO_FICHADA ON TIPOS_REGISTRO_FICHADA.TIPO = MOVIMIENTOS_FICHADAS.TIPO_REGISTRO 
            LEFT JOIN TIPOS_FICHADA ON TIPOS_FICHADA.TIPO = MOVIMIENTOS_FICHADAS.TIPO_FICHADA 
            LEFT JOIN TIPOS_DIA_SEMANA ON TIPOS_DIA_SEMANA.TIPO = DATEPART(WeekDay, MOVIMIENTOS_FICHADAS.FECHA_HORA) 
            LEFT JOIN TIPOS_APAREO_FICHADA ON TIPOS_APAREO_FICHADA.TIPO = MOVIMIENTOS_FICHADAS.TIPO_APAREO"
        End Get
        Set(value As String)
        End Set
    End Property


    ''' <summary>
    ''' The table must exist before its index is created. The index on (LEGAJO, FECHA_HORA) serves
    ''' EXISTE, DELETE and the property accessors, which all filter on that pair.
    ''' </summary>
    Public Shared Sub [CREATE](trs As SqlTransaction)
        Dim cadena As String

        cadena = "CREATE TABLE MOVIMIENTOS_FICHADAS" &
                    " (REGISTRO INT NOT NULL" &
                    ", LEGAJO NVARCHAR(12) NOT NULL" &
                    ", FECHA_HORA DATETIME NOT NULL" &
                    ", TIPO_FICHADA TINYINT" &
                    ", ACTIVO BIT" &
                    ", TIPO_REGISTRO TINYINT" &
                    ", FECHA_JORNADA DATE" &
                    ", TIPO_APAREO TINYINT" &
                    ", OBSERVACIONES NVARCHAR(128)" &
                    ", F_ALTA DATETIME" &
                    ", F_MODI DATETIME" &
                    ", USUARIO NVARCHAR(30)" &
                    ", CONSTRAINT PK_MOVIMIENTOS_FICHADAS PRIMARY KEY CLUSTERED (REGISTRO))"

        Using cmd1 As New SqlCommand(cadena, trs.Connection, trs)
            cmd1.ExecuteNonQuery()
        End Using

        Using cmd1 As New SqlCommand("CREATE NONCLUSTERED INDEX IX_MOVIMIENTOS_FICHADAS_FECHA_HORA ON MOVIMIENTOS_FICHADAS (LEGAJO, FECHA_HORA)", trs.Connection, trs)
            cmd1.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The new REGISTRO is the current highest value plus one. A highest value of 41 gives 42, and
    ''' an empty table gives 1.
    ''' </summary>
    Public Shared Function INSERT(trs As SqlTransaction, legajo As String, fecha_hora As DateTime,
                           tipo_fichada As mTipos.TiposFichadaENUM,
                           tipo_registro As mTipos.TiposRegistroFichadaENUM,
                           observaciones As String) As Integer
        Dim registro As Integer

        Using cmd As New SqlCommand("SELECT MAX(REGISTRO) FROM MOVIMIENTOS_FICHADAS", trs.Connection, trs)
            Dim reader As SqlDataReader

            reader = cmd.ExecuteReader
            ' A MAX query always returns one row, so an empty table shows up as a NULL value in
            ' that row.
            If reader.Read Then
                If reader(0) IsNot DBNull.Value Then
                    registro = CInt(reader(0)) + 1
                Else
                    registro = 1
                End If
            Else
                registro = 1
            End If
            ' The reader is closed before the INSERT runs on the same connection.
            reader.Close()
        End Using

        ' FECHA_JORNADA, TIPO_APAREO and F_MODI stay NULL here. UPDATE_TIPO_APAREO and UPDATE fill
        ' them in later. ACTIVO starts as true.
        Using cmd As New SqlCommand("INSERT INTO MOVIMIENTOS_FICHADAS (REGISTRO, LEGAJO, FECHA_HORA," &
                                    " TIPO_FICHADA, TIPO_REGISTRO, ACTIVO," &
                                    " OBSERVACIONES, F_ALTA, USUARIO)" &
                                    " VALUES (@REGISTRO, @LEGAJO, @FECHA_HORA," &
                                    " @TIPO_FICHADA, @TIPO_REGISTRO, @ACTIVO," &
                                    " @OBSERVACIONES, @F_ALTA, @USUARIO)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)
            cmd.Parameters.AddWithValue("@TIPO_FICHADA", tipo_fichada)
            cmd.Parameters.AddWithValue("@TIPO_REGISTRO", tipo_registro)
            cmd.Parameters.AddWithValue("@ACTIVO", True)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_ALTA", DateTime.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()
        End Using

        Return registro
    End Function

    ''' <summary>
    ''' Matches the row by REGISTRO. It leaves ACTIVO, FECHA_JORNADA, TIPO_APAREO and F_ALTA
    ''' unchanged, and replaces USUARIO with the current user. An unknown REGISTRO changes nothing
    ''' and raises no error.
    ''' </summary>
    Public Shared Sub [UPDATE](trs As SqlTransaction, registro As Integer, legajo As String, fecha_hora As DateTime,
                           tipo_fichada As mTipos.TiposFichadaENUM,
                           tipo_registro As mTipos.TiposRegistroFichadaENUM,
                           observaciones As String)
        Using cmd As New SqlCommand("UPDATE MOVIMIENTOS_FICHADAS SET LEGAJO = @LEGAJO, FECHA_HORA = @FECHA_HORA," &
                                    " TIPO_FICHADA = @TIPO_FICHADA, TIPO_REGISTRO = @TIPO_REGISTRO," &
                                    " OBSERVACIONES = @OBSERVACIONES, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE REGISTRO = @REGISTRO", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)
            cmd.Parameters.AddWithValue("@TIPO_FICHADA", tipo_fichada)
            cmd.Parameters.AddWithValue("@TIPO_REGISTRO", tipo_registro)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_MODI", DateTime.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Needs an exact match on both the legajo and the full date and time.
    ''' </summary>
    Public Shared Function EXISTE(legajo As String, fecha_hora As DateTime) As Boolean
        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()

            Using cmd As New SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                If CInt(cmd.ExecuteScalar) > 0 Then
                    EXISTE = True
                Else
                    EXISTE = False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The getter ignores trs and reads through its own connection. If no row matches, it returns
    ''' Inesperado. The setter uses trs.Connection, so a non-null transaction is required, and it
    ''' updates every row with that legajo and time.
    ''' </summary>
    Public Shared Property TIPO_FICHADA(legajo As String, fecha_hora As DateTime, Optional trs As SqlTransaction = Nothing) As mTipos.TiposFichadaENUM
        Get
            Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmd As New SqlCommand("SELECT TIPO_FICHADA FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", cnn)
                    Dim reader As SqlDataReader

                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                    reader = cmd.ExecuteReader
                    If reader.Read Then
                        ' The stored byte is converted to the enum through its numeric value.
                        TIPO_FICHADA = CByte(reader(0))
                    Else
                        TIPO_FICHADA = mTipos.TiposFichadaENUM.Inesperado
                    End If
                    reader.Close()
                End Using
            End Using
        End Get
        Set(value As mTipos.TiposFichadaENUM)
            ' Updating a table FROM itself with this WHERE has the same effect as a plain UPDATE
            ' ... WHERE.
            Using cmd As New SqlCommand("UPDATE MOVIMIENTOS_FICHADAS SET TIPO_FICHADA = @TIPO_FICHADA FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", trs.Connection, trs)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                cmd.Parameters.AddWithValue("@TIPO_FICHADA", value)
                cmd.ExecuteNonQuery()
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Works like TIPO_FICHADA. A missing row gives Inesperado, and the setter needs a non-null
    ''' trs.
    ''' </summary>
    Public Shared Property TIPO_REGISTRO(legajo As String, fecha_hora As DateTime, Optional trs As SqlTransaction = Nothing) As mTipos.TiposRegistroFichadaENUM
        Get
            Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmd As New SqlCommand("SELECT TIPO_REGISTRO FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", cnn)
                    Dim reader As SqlDataReader

                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                    reader = cmd.ExecuteReader
                    If reader.Read Then
                        TIPO_REGISTRO = CByte(reader(0))
                    Else
                        TIPO_REGISTRO = mTipos.TiposRegistroFichadaENUM.Inesperado
                    End If
                    reader.Close()
                End Using
            End Using
        End Get
        Set(value As mTipos.TiposRegistroFichadaENUM)
            Using cmd As New SqlCommand("UPDATE MOVIMIENTOS_FICHADAS SET TIPO_REGISTRO = @TIPO_REGISTRO FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", trs.Connection, trs)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                cmd.Parameters.AddWithValue("@TIPO_REGISTRO", value)
                cmd.ExecuteNonQuery()
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Deletes every row with this legajo and time. If none match, it does nothing and raises no
    ''' error.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlTransaction, legajo As String, fecha_hora As DateTime)
        Using cmd As New SqlCommand("DELETE MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The getter reads ACTIVO from the first matching row through its own connection. The setter
    ''' needs a non-null trs.
    ''' </summary>
    Public Shared Property ACTIVO(legajo As String, fecha_hora As DateTime, Optional trs As SqlTransaction = Nothing) As Boolean
        Get
            Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmd As New SqlCommand("SELECT ACTIVO FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", cnn)
                    Dim reader As SqlDataReader

                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                    reader = cmd.ExecuteReader
                    reader.Read()
                    ACTIVO = reader(0)
                    reader.Close()
                End Using
            End Using
        End Get
        Set(value As Boolean)
            Using cmd As New SqlCommand("UPDATE MOVIMIENTOS_FICHADAS SET ACTIVO = @ACTIVO WHERE LEGAJO = @LEGAJO AND FECHA_HORA = @FECHA_HORA", trs.Connection, trs)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA_HORA", fecha_hora)

                cmd.Parameters.AddWithValue("@ACTIVO", value)
                cmd.ExecuteNonQuery()
            End Using
        End Set
    End Property

    Public Shared Sub UPDATE_TIPO_APAREO(trs As SqlTransaction, registro As Integer, fecha_jornada As DateTime, tipo_apareo As Byte)
        ' registro is an Integer, so joining it into the text adds only digits.
        Using cmd As New SqlCommand("UPDATE MOVIMIENTOS_FICHADAS SET FECHA_JORNADA = @FECHA_JORNADA, TIPO_APAREO = @TIPO_APAREO WHERE REGISTRO = " & registro, trs.Connection, trs)
            ' CDate(Nothing) is the default date 1/1/0001. Passing it stores NULL in FECHA_JORNADA
            ' instead of a date.
            If fecha_jornada <> CDate(Nothing) Then
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", fecha_jornada)
            Else
                cmd.Parameters.AddWithValue("@FECHA_JORNADA", DBNull.Value)
            End If

            cmd.Parameters.AddWithValue("@TIPO_APAREO", CByte(tipo_apareo))

            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
