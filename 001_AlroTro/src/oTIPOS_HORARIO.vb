''' <summary>
''' Builds and fills TIPOS_HORARIO, a lookup table that gives a description and an explanatory
''' comment to each mTipos.TiposHorarioENUM value. CREATE makes the table in the caller's
''' transaction and then calls INICIALIZA. INICIALIZA empties the table and inserts the four known
''' types, so the seeding can run again without breaking the primary key on TIPO. DESCRIPCION and
''' COMENTARIOS each read one row by type on a connection of their own.
''' </summary>
Public Class oTIPOS_HORARIO

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim sSQL As String = "CREATE TABLE TIPOS_HORARIO (TIPO TINYINT NOT NULL, DESCRIPCION NVARCHAR(50), COMENTARIOS NVARCHAR(256), CONSTRAINT PK_TIPOS_HORARIO PRIMARY KEY CLUSTERED (TIPO))"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub

    ''' <summary>
    ''' TIPO is the primary key, so inserting a type that already exists fails. A Nothing comment is
    ''' stored as an empty string.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposHorarioENUM, ByVal descripcion As String, ByVal comentarios As String)

        Using cmd As New SqlClient.SqlCommand("INSERT INTO TIPOS_HORARIO (TIPO, DESCRIPCION, COMENTARIOS) VALUES (@TIPO, @DESCRIPCION, @COMENTARIOS)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@TIPO", tipo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@COMENTARIOS", If(comentarios, ""))
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' An unknown type returns an empty string. So does a NULL column, because DBNull.ToString
    ''' gives an empty string.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposHorarioENUM) As String
        Get
            Dim cAux As String
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_HORARIO WHERE TIPO = @TIPO", cnn)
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
    ''' Returns an empty string for an unknown type or a NULL comment, the same as DESCRIPCION.
    ''' </summary>
    Public Shared ReadOnly Property COMENTARIOS(ByVal tipo As mTipos.TiposHorarioENUM) As String
        Get
            Dim cAux As String
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlClient.SqlCommand("SELECT COMENTARIOS FROM TIPOS_HORARIO WHERE TIPO = @TIPO", cnn)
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
    ''' Deleting first makes this repeatable: every existing row, including any type no longer
    ''' seeded, is removed before the four fixed rows go back in. The delete and the inserts share
    ''' the caller's transaction, so a failure part way through rolls back to the old rows.
    ''' </summary>
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        Using cmd As New SqlClient.SqlCommand("DELETE FROM TIPOS_HORARIO", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposHorarioENUM.Nulo, "OMITIR", "El Sistema no procesa las fichadas de este legajo.")
        INSERT(trs, mTipos.TiposHorarioENUM.Fijo, "FIJO", "El Sistema compara un calendario con las fichadas. No es necesario que el agente indique si está fichando Entrada o Salida.")
        INSERT(trs, mTipos.TiposHorarioENUM.Flexible, "FLEXIBLE", "El Sistema contabiliza las horas en función de las entradas y salidas. El agente deberá indicar si está fichando Entrada o Salida. En esta modalidad se ignoran los calendarios asignados al legajo.")
        INSERT(trs, mTipos.TiposHorarioENUM.FijoFlexible, "FIJO FLEXIBLE", "Combina el horario fijo para establecer resultados y los horarios fuera del calendario para horas extras.")

    End Sub

End Class
