' Maintains the TABLA_GRUPOS list, which maps a code to its description. CREATE, INSERT, UPDATE
' and DELETE run on the caller's SqlTransaction. EXISTE, SELECT_DESCRIPCION and SELECT_COUNT each
' open a separate connection from CADENA_CONEXION_SQLSERVER. Writes record the time and the
' current USUARIO.
Imports System.Data.SqlClient
Public Class oTABLA_GRUPOS

    ''' <summary>
    ''' CODIGO is the clustered primary key, so each code can appear only once.
    ''' </summary>
    Public Shared Sub [CREATE](trs As SqlTransaction)
        Dim cadena As String = "CREATE TABLE TABLA_GRUPOS " &
        "(CODIGO NVARCHAR(10) NOT NULL," &
        " DESCRIPCION NVARCHAR(50)," &
        " F_ALTA DATETIME," &
        " F_MODI DATETIME," &
        " USUARIO NVARCHAR(30)," &
        " CONSTRAINT PK_TABLA_GRUPOS PRIMARY KEY CLUSTERED (CODIGO))"
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every column and row, with no WHERE or ORDER BY.
    ''' </summary>
    Public Shared ReadOnly Property CADENA_SELECT As String
        Get
            Return "SELECT * FROM TABLA_GRUPOS"
        End Get
    End Property

    ''' <summary>
    ''' Inserting a code that already exists fails with a primary-key violation inside the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Sub INSERT(trs As SqlTransaction, codigo As String, descripcion As String)
        Using cmd As New SqlCommand("INSERT INTO TABLA_GRUPOS (CODIGO, DESCRIPCION, F_ALTA, USUARIO) VALUES (@CODIGO, @DESCRIPCION, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@F_ALTA", DateTime.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Keeps F_ALTA as it was. An unknown code changes no rows and raises no error.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlTransaction, codigo As String, descripcion As String)
        Using cmd As New SqlCommand("UPDATE TABLA_GRUPOS SET DESCRIPCION = @DESCRIPCION, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@F_MODI", DateTime.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deleting a code that does not exist removes nothing and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlTransaction, codigo As String)
        Using cmd As New SqlCommand("DELETE FROM TABLA_GRUPOS WHERE CODIGO = @CODIGO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function EXISTE(codigo As String) As Boolean
        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_GRUPOS WHERE CODIGO = @CODIGO", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                If CInt(cmd.ExecuteScalar) > 0 Then
                    EXISTE = True
                Else
                    EXISTE = False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns "" both when the code is missing and when its description is NULL, because
    ''' DBNull.ToString gives an empty string.
    ''' </summary>
    Public Shared Function SELECT_DESCRIPCION(codigo As String) As String
        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT DESCRIPCION FROM TABLA_GRUPOS WHERE CODIGO = @CODIGO", cnn)
                Dim reader As SqlDataReader
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                reader = cmd.ExecuteReader
                If reader.Read Then
                    SELECT_DESCRIPCION = reader(0).ToString
                Else
                    SELECT_DESCRIPCION = ""
                End If
                reader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' COUNT(*) comes back as an Object holding an integer and is converted on return. An empty
    ''' table gives 0.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer
        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_GRUPOS", cnn)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

End Class
