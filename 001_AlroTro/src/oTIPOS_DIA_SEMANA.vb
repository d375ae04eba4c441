''' <summary>
''' Creates the TIPOS_DIA_SEMANA lookup and seeds it with a day name for each
''' mTipos.TiposDiaSemanaENUM value. All of this runs on the caller's transaction, passing from
''' CREATE to INICIALIZA to INSERT. DESCRIPCION reads a name back on a separate connection.
''' </summary>
Public Class oTIPOS_DIA_SEMANA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_DIA_SEMANA " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_DIA_SEMANA PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    ''' <summary>
    ''' Takes tipo as Byte to match the TINYINT column. The enum values passed from INICIALIZA are
    ''' converted to Byte on the call, so each must lie between 0 and 255.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As Byte, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_DIA_SEMANA " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposDiaSemanaENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                ' The enum is concatenated into the SQL as its numeric value. When that value has
                ' no row, ExecuteScalar returns Nothing, so the ToString call throws instead of
                ' yielding an empty string.
                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_DIA_SEMANA WHERE TIPO = " & tipo, cnn)
                    DESCRIPCION = cmdSelect.ExecuteScalar.ToString
                    Exit Property
                End Using
            End Using
        End Get
    End Property

    Public Shared Sub INICIALIZA(ByVal trs As SqlClient.SqlTransaction)

        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_DIA_SEMANA", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposDiaSemanaENUM.Domingo, "Domingo")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Lunes, "Lunes")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Martes, "Martes")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Miercoles, "Miercoles")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Jueves, "Jueves")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Viernes, "Viernes")
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Sabado, "Sabado")
        ' Domingo2 is a separate key that also maps to the text Domingo, so two TIPO values share
        ' one name.
        INSERT(trs, mTipos.TiposDiaSemanaENUM.Domingo2, "Domingo")

    End Sub
End Class
