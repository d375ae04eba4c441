''' <summary>
''' Defines and seeds a small lookup table that maps each mTipos.TiposAlgoritmosFlexibleENUM value
''' to a description and a comment. CREATE builds the table inside the caller's transaction and then
''' calls INICIALIZA. INICIALIZA empties the table and reinserts the two fixed rows through INSERT,
''' so the table must not already exist when CREATE runs. The DESCRIPCION and COMENTARIOS properties
''' each read one column on their own connection, apart from any transaction.
''' </summary>
Public Class oTIPOS_ALGORITMO_FLEXIBLE

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_ALGORITMO_FLEXIBLE " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                     "COMENTARIOS NVARCHAR(256), " & _
                    "CONSTRAINT PK_TIPOS_ALGORITMO_FLEXIBLE PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' Seeding uses the same transaction as the CREATE TABLE, so if the caller rolls back, both
        ' the table and its rows disappear together.
        INICIALIZA(trs)

    End Sub
    ''' <summary>
    ''' Adds one row on the caller's transaction. A TIPO already present breaks the primary key, and
    ''' the insert throws.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposAlgoritmosFlexibleENUM, ByVal descripcion As String, ByVal comentarios As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_ALGORITMO_FLEXIBLE " & _
                                                    "(TIPO, DESCRIPCION, COMENTARIOS) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION, @COMENTARIOS)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.Parameters.AddWithValue("@COMENTARIOS", comentarios)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Opens a fresh connection on each call and returns the DESCRIPCION for tipo, or an empty
    ''' string when no row matches. A NULL column also comes back empty, because DBNull.ToString
    ''' yields an empty string.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposAlgoritmosFlexibleENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_ALGORITMO_FLEXIBLE WHERE TIPO = @TIPO", cnn)
                    cmdSelect.Parameters.AddWithValue("@TIPO", tipo)
                    Dim rd As SqlClient.SqlDataReader = cmdSelect.ExecuteReader
                    If rd.Read Then
                        DESCRIPCION = rd(0).ToString
                    Else
                        DESCRIPCION = ""
                    End If
                    rd.Close()
                    Exit Property
                End Using
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Does the same lookup as DESCRIPCION, but for the COMENTARIOS column. It returns the same
    ''' empty string when tipo has no row.
    ''' </summary>
    Public Shared ReadOnly Property COMENTARIOS(ByVal tipo As mTipos.TiposAlgoritmosFlexibleENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmdSelect As New SqlClient.SqlCommand("SELECT COMENTARIOS FROM TIPOS_ALGORITMO_FLEXIBLE WHERE TIPO = @TIPO", cnn)
                    cmdSelect.Parameters.AddWithValue("@TIPO", tipo)
                    Dim rd As SqlClient.SqlDataReader = cmdSelect.ExecuteReader
                    If rd.Read Then
                        COMENTARIOS = rd(0).ToString
                    Else
                        COMENTARIOS = ""
                    End If
                    rd.Close()
                    Exit Property
                End Using
            End Using
        End Get
    End Property
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        ' Clearing first lets INICIALIZA run again on a populated table without the inserts below
        ' hitting primary key violations.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_ALGORITMO_FLEXIBLE", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposAlgoritmosFlexibleENUM.Manual, "MANUAL", "El empleado debe indicar que entra o sale.")
        INSERT(trs, mTipos.TiposAlgoritmosFlexibleENUM.Inteligente, "INTELIGENTE", "Si entre dos fichadas concecutivas hay menos de 10 horas la primera se toma como entrada y la ultima como salida.")

    End Sub

End Class
