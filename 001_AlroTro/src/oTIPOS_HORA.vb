''' <summary>
''' Creates the TIPOS_HORA lookup table and fills it with four hour-category rows on the caller's
''' transaction. CREATE hands off to INICIALIZA, which clears the table and calls INSERT once per
''' category. No reader is defined here, so these descriptions are only written.
''' </summary>
Public Class oTIPOS_HORA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_HORA " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                "CONSTRAINT PK_TIPOS_HORA PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    ''' <summary>
    ''' A repeated TIPO violates PK_TIPOS_HORA and makes the insert throw.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposHoraENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_HORA " & _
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

        ' Emptying the table first lets INICIALIZA reset the four rows even when it runs again on
        ' an existing table.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_HORA", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposHoraENUM.HorasNormales, "HORAS NORMALES")
        INSERT(trs, mTipos.TiposHoraENUM.HorasExtrasSimples, "HORAS EXTRAS SIMPLES")
        ' The percent sign is plain text inside the parameter value and has no meaning to SQL.
        INSERT(trs, mTipos.TiposHoraENUM.HorasExtras50, "HORAS EXTRAS 50%")
        INSERT(trs, mTipos.TiposHoraENUM.HorasExtras100, "HORAS EXTRAS 100%")

    End Sub
End Class
