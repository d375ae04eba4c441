''' <summary>
''' Creates and fills a lookup table that pairs each mTipos.TiposApareoFichadas value with a fixed
''' text, covering the fixed-schedule and flexible-schedule entries and their error cases. CREATE
''' issues the CREATE TABLE on the caller's transaction and immediately seeds it through INICIALIZA.
''' INICIALIZA wipes the table and calls INSERT once per code. DESCRIPCION is the only reader, and
''' it works on its own connection.
''' </summary>
Public Class oTIPOS_APAREO_FICHADA

    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)

        Dim strSQL As String
        strSQL = "CREATE TABLE TIPOS_APAREO_FICHADA " & _
                    "(TIPO TINYINT NOT NULL, " & _
                     "DESCRIPCION NVARCHAR(50), " & _
                    "CONSTRAINT PK_TIPOS_APAREO_FICHADA PRIMARY KEY CLUSTERED (TIPO))"

        Using cmd As New SqlClient.SqlCommand(strSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

        ' Running the seed inside the same transaction keeps the table and its thirteen rows
        ' together. If the caller rolls back after a failed insert, no half-filled table remains.
        INICIALIZA(trs)

    End Sub
    ''' <summary>
    ''' Inserts one code/text pair. Because TIPO is the primary key, passing the same code twice
    ''' makes ExecuteNonQuery throw.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal tipo As mTipos.TiposApareoFichadas, ByVal descripcion As String)

        Using cmdINSERT As New SqlClient.SqlCommand("INSERT INTO TIPOS_APAREO_FICHADA " & _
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
    ''' Looks the text up by code on a new connection, binding the code as a parameter. It returns
    ''' an empty string when the code has no row.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal tipo As mTipos.TiposApareoFichadas) As String
        Get
            Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()

                Using cmdSelect As New SqlClient.SqlCommand("SELECT DESCRIPCION FROM TIPOS_APAREO_FICHADA WHERE TIPO = @TIPO", cnn)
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

        ' Deleting every row first is what makes INICIALIZA repeatable. Without it, a second call
        ' would fail on the first duplicate key.
        Using cmdDELETE As New SqlClient.SqlCommand("DELETE FROM TIPOS_APAREO_FICHADA", trs.Connection, trs)
            cmdDELETE.ExecuteNonQuery()
        End Using

        ' The order of these calls does not matter to the table, since TIPO alone is the key. Each
        ' text is stored exactly as written and must fit the NVARCHAR(50) column.
        INSERT(trs, mTipos.TiposApareoFichadas.EntradaHorarioFijo, "ENTRADA EN HORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.SalidaHorarioFijo, "SALIDA EN HORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorOmitidoPorHorariosFijos, "OMITIDO POR HORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFijoFichajeIgnorado, "IGNORADO POR RHORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFijoEntradaRedundante, "ENTRADA REDUNDANTE EN HORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFijoSalidaRedundate, "SALIDA REDUNDANTE EN HORARIO FIJO")
        INSERT(trs, mTipos.TiposApareoFichadas.EntradaHorarioFlexible, "ENTRADA EN HORARIO FLEXIBLE")
        INSERT(trs, mTipos.TiposApareoFichadas.SalidaHorarioFlexible, "SALIDA EN HORARIO FLEXIBLE")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFlexibleEsperabaEntrada, "SE ESPERABA ENTRADA EN HORARIO FLEXIBLE")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFlexibleEsperabaSalida, "SE ESPERABA SALIDA EN HORARIO FLEXIBLE")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFlexibleNoEncontroSalida, "NO SE ENCTRO FICHADA DE SALIDA")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFlexibleRepiteFichada, "FICHADA REDUNDANTE EN HORARIO FLEXIBLE")
        INSERT(trs, mTipos.TiposApareoFichadas.ErrorHorarioFlexibleFichadaInesperada, "FICHADA INESPERADA EN HORARIO FLEXIBLE")

    End Sub

End Class
