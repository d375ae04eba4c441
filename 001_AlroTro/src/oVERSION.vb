''' <summary>
''' Keeps the database's schema version in a VERSION table meant to hold one row, plus a
''' VERSION_HISTORIAL log of program releases. The two CREATE methods only build the tables.
''' UPDATE_VERSION inserts the single row on first use and updates it afterwards, so callers need
''' not know whether the row exists. The version number can be read on the caller's transaction or
''' on a new connection, and both reads return 0 when no row exists. LLAVE is not written by
''' UPDATE_VERSION; it is read and written only by its own two methods, which run outside any
''' transaction.
''' </summary>
Public Class oVERSION

    Public Shared Sub CREATE_VERSION(ByVal trs As SqlClient.SqlTransaction)

        Dim sSQL As String = "CREATE TABLE VERSION (NUMERO INT, FECHA DATE, LLAVE NVARCHAR(8), F_MODI DATETIME)"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Sub CREATE_VERSION_HISTORIAL(ByVal trs As SqlClient.SqlTransaction)

        Dim sSQL As String = "CREATE TABLE VERSION_HISTORIAL (NUMERO INT, VERSION_PROGRAMA NVARCHAR(30), FECHA_LANZAMIENTO DATE, COMENTARIOS NVARCHAR(255), F_ALTA DATETIME)"
        Using cmd As New SqlClient.SqlCommand(sSQL, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Reads through the caller's transaction, so it sees a VERSION table or row created earlier in
    ''' that same uncommitted transaction. Returns 0 when the table is empty.
    ''' </summary>
    Public Shared Function SELECT_VERSION_DATA_BASE(ByVal trs As SqlClient.SqlTransaction) As Integer

        Dim nAux As Integer
        Using cmd As New SqlClient.SqlCommand("SELECT NUMERO FROM VERSION", trs.Connection, trs)

            Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
            If rs.Read Then
                nAux = rs.Item(0)
            Else
                nAux = 0
            End If
            rs.Close()

        End Using
        Return nAux

    End Function

    ''' <summary>
    ''' The same read on a new connection, for callers without a transaction. A NULL NUMERO fails
    ''' the conversion to Integer.
    ''' </summary>
    Public Shared Function SELECT_VERSION_DATA_BASE() As Integer

        Dim nAux As Integer
        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT NUMERO FROM VERSION", cnn)

                Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                If rs.Read Then
                    nAux = rs.Item(0)
                Else
                    nAux = 0
                End If
                rs.Close()

            End Using
        End Using
        Return nAux

    End Function

    ''' <summary>
    ''' Counts the rows first. If there are none it inserts one; otherwise it updates every row,
    ''' since there is no WHERE. Both paths take FECHA from the caller and stamp F_MODI with the
    ''' local time.
    ''' </summary>
    Public Shared Sub UPDATE_VERSION(ByVal trs As SqlClient.SqlTransaction, ByVal numero_version As Integer, ByVal fecha_version As Date)

        Dim cant_reg As Integer

        Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM VERSION", trs.Connection, trs)
            ' Convert.ToInt32 turns the boxed COUNT(*) result into an Integer for the zero test.
            cant_reg = Convert.ToInt32(cmd.ExecuteScalar)
        End Using
        If cant_reg = 0 Then
            Using cmd As New SqlClient.SqlCommand("INSERT INTO VERSION (NUMERO, FECHA, F_MODI) VALUES (@NUMERO, @FECHA, @F_MODI)", trs.Connection, trs)
                cmd.Parameters.AddWithValue("@NUMERO", numero_version)
                cmd.Parameters.AddWithValue("@FECHA", fecha_version)
                cmd.Parameters.AddWithValue("@F_MODI", DateTime.Now)
                cmd.ExecuteNonQuery()
            End Using
        Else
            Using cmd As New SqlClient.SqlCommand("UPDATE VERSION SET NUMERO = @NUMERO, FECHA = @FECHA, F_MODI = @F_MODI", trs.Connection, trs)
                cmd.Parameters.AddWithValue("@NUMERO", numero_version)
                cmd.Parameters.AddWithValue("@FECHA", fecha_version)
                cmd.Parameters.AddWithValue("@F_MODI", DateTime.Now)
                cmd.ExecuteNonQuery()
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Appends one history row per call. Nothing here stops a NUMERO from being repeated, and
    ''' F_ALTA records the local insertion time.
    ''' </summary>
    Public Shared Sub INSERT_HISTORIAL_VERSION(ByVal trs As SqlClient.SqlTransaction, ByVal numero As Integer, ByVal product_version As String, ByVal fecha_lanzamiento As Date, ByVal comentarios As String)

        Using cmd As New SqlClient.SqlCommand("INSERT INTO VERSION_HISTORIAL (NUMERO, VERSION_PROGRAMA, FECHA_LANZAMIENTO, COMENTARIOS, F_ALTA) VALUES (@NUMERO, @VERSION_PROGRAMA, @FECHA_LANZAMIENTO, @COMENTARIOS, @F_ALTA)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@VERSION_PROGRAMA", product_version)
            cmd.Parameters.AddWithValue("@FECHA_LANZAMIENTO", fecha_lanzamiento)
            cmd.Parameters.AddWithValue("@COMENTARIOS", comentarios)
            cmd.Parameters.AddWithValue("@F_ALTA", DateTime.Now)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Commits at once on its own connection and sets LLAVE on every VERSION row. If the table has
    ''' no row yet, nothing is stored, so UPDATE_VERSION has to run first.
    ''' </summary>
    Public Shared Sub UPDATE_VERSION_LLAVE(ByVal llave As String)

        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("UPDATE VERSION SET LLAVE = @LLAVE", cnn)
                cmd.Parameters.AddWithValue("@LLAVE", llave)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Returns an empty string both when VERSION has no row and when LLAVE is NULL, because
    ''' DBNull.ToString gives an empty string.
    ''' </summary>
    Public Shared Function SELECT_VERSION_LLAVE() As String

        Dim cAux3 As String
        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT LLAVE FROM VERSION", cnn)

                Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
                If rs.Read Then
                    cAux3 = rs.Item(0).ToString
                Else
                    cAux3 = ""
                End If
                rs.Close()

            End Using
        End Using
        Return cAux3

    End Function

End Class
