''' <summary>
''' Keeps the TIPOS_RELOJ lookup, which pairs each mTipos.TiposRelojENUM value with a display text
''' under a SMALLINT key. CREATE makes the table on the caller's transaction and at once seeds three
''' rows through INICIALIZA and INSERT. DESCRIPCION returns a row's text using its own connection.
''' </summary>
Public Class oTIPOS_RELOJ

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        ' Unlike the other TIPOS tables, the key here is SMALLINT, so codes from -32768 to 32767
        ' fit.
        strSQL = "CREATE TABLE TIPOS_RELOJ " & _
                    "(TIPO SMALLINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_RELOJ PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        INICIALIZA(trs)

    End Sub
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposRelojENUM, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_RELOJ " & _
                                                    "(TIPO, DESCRIPCION) " & _
                                                    "VALUES " & _
                                                    "(@TIPO, @DESCRIPCION)", _
                                                    trs.Connection, trs)
            cmdINSERT.Parameters.AddWithValue("@TIPO", tipo)
            cmdINSERT.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmdINSERT.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposRelojENUM) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                ' CShort turns the enum into its Int16 number before that number is concatenated
                ' into the SQL. A value outside the SMALLINT range throws OverflowException here,
                ' while a missing row returns an empty string.
                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_RELOJ WHERE TIPO = " & CShort(tipo), cnn)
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

        ' Clearing first allows INICIALIZA to be rerun without primary key errors.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_RELOJ", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        INSERT(trs, mTipos.TiposRelojENUM.ZK, "ZK")
        INSERT(trs, mTipos.TiposRelojENUM.Anviz, "Anviz A300")
        INSERT(trs, mTipos.TiposRelojENUM.FingerTech, "Finger Tech")

    End Sub
End Class
