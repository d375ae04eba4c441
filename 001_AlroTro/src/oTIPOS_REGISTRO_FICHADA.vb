''' <summary>
''' Defines the TIPOS_REGISTRO_FICHADA lookup, which holds one row each for the Automatico and
''' Manual values of mTipos.TiposRegistroFichadaENUM. CREATE runs on the caller's transaction and
''' seeds the table through INICIALIZA and INSERT, so the table must not exist beforehand.
''' DESCRIPCION reads a description back independently of that transaction.
''' </summary>
Public Class oTIPOS_REGISTRO_FICHADA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_REGISTRO_FICHADA " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_REGISTRO_FICHADA PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' Seeding right after the CREATE TABLE means that, once the caller commits, the table is
        ' never left empty.
        INICIALIZA(trs)

    End Sub
    ''' <summary>
    ''' Writes one row using bound parameters. A second row for the same tipo fails on the primary
    ''' key.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposRegistroFichadaENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_REGISTRO_FICHADA " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection and returns the description, or an empty
    ''' string when tipo is missing.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposRegistroFichadaENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_REGISTRO_FICHADA WHERE TIPO = @TIPO", cnn)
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

        ' The DELETE clears any earlier rows, so the two inserts below cannot collide with
        ' existing keys.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_REGISTRO_FICHADA", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposRegistroFichadaENUM.Automatico, "AUTOMATICO")
        INSERT(trs, mTipos.TiposRegistroFichadaENUM.Manual, "MANUAL")

    End Sub

End Class
