''' <summary>
''' Builds and fills TIPOS_HORA_FIN_SEMANA, a lookup table from mTipos.TiposHoraFinSemanaENUM values
''' to descriptions. CREATE builds the table in the caller's transaction and calls INICIALIZA, which
''' deletes every row and reinserts the two fixed types. DESCRIPCION reads a single description on
''' its own connection.
''' </summary>
Public Class oTIPOS_HORA_FIN_SEMANA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim sSQL As String = "CREATE TABLE TIPOS_HORA_FIN_SEMANA (TIPO TINYINT NOT NULL, DESCRIPCION NVARCHAR(50), CONSTRAINT PK_TIPOS_HORA_FIN_SEMANA PRIMARY KEY CLUSTERED (TIPO))"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub

    ''' <summary>
    ''' TIPO is the primary key, so a duplicate type makes this insert fail.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposHoraFinSemanaENUM, ByVal descripcion As String)

        Using cmd As New SqlClient.SqlCommand("INSERT INTO TIPOS_HORA_FIN_SEMANA (TIPO, DESCRIPCION) VALUES (@TIPO, @DESCRIPCION)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@TIPO", tipo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Returns an empty string when the type has no row or its description is NULL.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposHoraFinSemanaENUM) As String
        Get
            Dim cAux As String
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_HORA_FIN_SEMANA WHERE TIPO = @TIPO", cnn)
                    cmd.Parameters.AddWithValue("@TIPO", tipo)
                    Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If rs.Read Then
                        cAux = rs(0).ToString
                    Else
                        cAux = ""
                    End If
                    rs.Close()
                End Using
            End Using
            Return cAux
        End Get
    End Property

    ''' <summary>
    ''' Clearing the table first lets this run again without primary key violations. The delete and
    ''' both inserts commit or roll back together with the caller's transaction.
    ''' </summary>
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TIPOS_HORA_FIN_SEMANA", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposHoraFinSemanaENUM.HorasExtras, "HORAS EXTRAS")
        INSERT(trs, mTipos.TiposHoraFinSemanaENUM.HorasNormales, "HORAS NORMALES")

    End Sub

End Class
