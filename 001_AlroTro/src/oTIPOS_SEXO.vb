''' <summary>
''' Builds the TIPOS_SEXO lookup and seeds its two rows on the caller's transaction. CREATE calls
''' INICIALIZA, which empties the table and adds each row through INSERT. DESCRIPCION returns the
''' stored text for a code on a separate connection, or an empty string if no row exists.
''' </summary>
Public Class oTIPOS_SEXO

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_SEXO " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(30), " & _
                    "CONSTRAINT PK_TIPOS_SEXO PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposSexoENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_SEXO " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposSexoENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                ' The enum is concatenated into the SQL text as its number rather than bound as a
                ' parameter.
                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_SEXO WHERE TIPO = " & tipo, cnn)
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
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        ' Deleting first keeps the reseed repeatable on a table that already has rows.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_SEXO", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposSexoENUM.Masculino, "MASCULINO")
        INSERT(trs, mTipos.TiposSexoENUM.Femenino, "FEMENINO")

    End Sub
End Class
