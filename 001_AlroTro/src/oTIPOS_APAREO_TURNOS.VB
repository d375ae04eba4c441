Public Class oTIPOS_APAREO_TURNOS

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_APAREO_TURNOS " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_APAREO_TURNOS PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposApareoTurnosENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_APAREO_TURNOS " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub
    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_APAREO_TURNOS", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposApareoTurnosENUM.Exito, "EXITO")
        INSERT(trs, mTipos.TiposApareoTurnosENUM.FaltaEntrada, "FALTA ENTRADA")
        INSERT(trs, mTipos.TiposApareoTurnosENUM.FaltaSalida, "FALTA SALIDA")

    End Sub

End Class
