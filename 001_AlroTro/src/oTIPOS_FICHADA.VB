Public Class oTIPOS_FICHADA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_FICHADA " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_FICHADA PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposFichadaENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_FICHADA " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposFichadaENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_FICHADA WHERE TIPO = @TIPO", cnn)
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
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_FICHADA", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposFichadaENUM.Entrada, "ENTRADA")
        INSERT(trs, mTipos.TiposFichadaENUM.Salida, "SALIDA")
        INSERT(trs, mTipos.TiposFichadaENUM.Inesperado, "INESPERADO")

    End Sub
End Class
