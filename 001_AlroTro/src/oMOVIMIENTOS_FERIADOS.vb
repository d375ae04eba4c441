' Stores holiday dates, one row per date, each with a description and two flags for male and
' female staff, and reads them back. CREATE and the three writes run on the connection of a
' transaction the caller passes in. The caller therefore opens, commits or rolls back the work,
' and several writes can share one unit of work. Each read opens and closes its own connection
' from CADENA_CONEXION_SQLSERVER, so reads run outside any caller's transaction. INSERT stamps
' F_ALTA and UPDATE stamps F_MODI with the local clock, and both record the shared USUARIO value.
Imports System.Data.SqlClient
''' <summary>
''' Para manejar las operaciones con la tabla de feriados
''' </summary>
Public Class oMOVIMIENTOS_FERIADOS
    ''' <summary>
    ''' Base query for every column, with no WHERE or ORDER BY, so callers that need a filter or an
    ''' order must append it. It is Public Shared and not ReadOnly, so any code can reassign it.
    ''' </summary>
    Public Shared CADENA_SELECT As String = "SELECT MOVIMIENTOS_FERIADOS.* FROM MOVIMIENTOS_FERIADOS"
    ''' <summary>
    ''' FECHA is the clustered primary key, so the server rejects a second holiday on the same date
    ''' and stores rows in date order.
    ''' </summary>
    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)
        Dim sSql As String = "CREATE TABLE " & _
                    "MOVIMIENTOS_FERIADOS (" & _
                    "FECHA DATE NOT NULL, " & _
                    "DESCRIPCION NVARCHAR(40), " & _
                    "MASCULINOS BIT, " & _
                    "FEMENINOS BIT, " & _
                    "F_ALTA DATETIME, " & _
                    "F_MODI DATETIME, " & _
                    "USUARIO NVARCHAR(30), " & _
                    "CONSTRAINT PK_MOVIMIENTOS_FERIADOS PRIMARY KEY CLUSTERED (FECHA))"

        ' Runs inside the caller's transaction, and the server raises an error if the table
        ' already exists.
        Using cmd As SqlCommand = New SqlCommand(sSql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Adds one holiday. A date that is already present violates the primary key, ExecuteNonQuery
    ''' throws a SqlException, and rollback is left to the caller. F_MODI stays NULL until the first
    ''' UPDATE.
    ''' </summary>
    Public Shared Sub INSERT(ByVal trs As SqlTransaction, ByVal fecha As Date, ByVal descripcion As String, ByVal masculinos As Boolean, ByVal femeninos As Boolean)
        Using cmd As SqlCommand = New SqlCommand("INSERT INTO MOVIMIENTOS_FERIADOS (FECHA, DESCRIPCION, MASCULINOS, FEMENINOS, F_ALTA, USUARIO) VALUES (@FECHA, @DESCRIPCION, @MASCULINOS, @FEMENINOS, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@MASCULINOS", masculinos)
            cmd.Parameters.AddWithValue("@FEMENINOS", femeninos)
            ' The creation stamp comes from the client machine's clock, not from the server's.
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Rewrites the description and both flags for the row with that date. The date itself is the
    ''' key and can't change here, so moving a holiday takes a DELETE and then an INSERT. A date
    ''' with no row affects zero rows without error, and F_ALTA is kept.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal fecha As Date, ByVal descripcion As String, ByVal masculinos As Boolean, ByVal femeninos As Boolean)
        Using cmd As SqlCommand = New SqlCommand("UPDATE MOVIMIENTOS_FERIADOS SET DESCRIPCION = @DESCRIPCION, MASCULINOS = @MASCULINOS, FEMENINOS = @FEMENINOS, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE FECHA = @FECHA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@MASCULINOS", masculinos)
            cmd.Parameters.AddWithValue("@FEMENINOS", femeninos)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' A date with no row deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlClient.SqlTransaction, ByVal fecha As Date)
        Using cmd As SqlCommand = New SqlCommand("DELETE FROM MOVIMIENTOS_FERIADOS WHERE FECHA = @FECHA", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Because FECHA is the primary key, the count is 0 or 1.
    ''' </summary>
    Public Shared Function EXISTE(ByVal fecha As Date) As Boolean
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_FERIADOS WHERE FECHA = @FECHA", cn)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                If CInt(cmd.ExecuteScalar) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Takes the first column of the first matching row as a Decimal. When there is no row, it
    ''' returns 0, so a caller can't tell a missing row from zero hours. The reader is closed
    ''' explicitly while the connection is still open.
    ''' </summary>
    Public Shared Function SELECT_HORAS_MINIMAS(ByVal codigo As Short, ByVal dia As Byte) As Decimal
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT HORAS_MINIMAS FROM MOVIMIENTOS_FERIADOS WHERE CODIGO = @CODIGO AND DIA = @DIA", cn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@DIA", dia)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Decimal
                If dr.Read Then
                    resultado = CDec(dr(0))
                Else
                    resultado = 0
                End If
                dr.Close()
                Return resultado
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Number of stored holidays; an empty table gives 0.
    ''' </summary>
    Public Shared Function SELECT_COUNT() As Integer
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_FERIADOS", cn)
                Return CInt(cmd.ExecuteScalar)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' For a date with no row, ExecuteScalar returns Nothing and CBool(Nothing) is False, so a
    ''' missing date reads as not applying to men. A NULL MASCULINOS comes back as DBNull, which
    ''' CBool can't convert, so it throws. INSERT and UPDATE here always set both flags.
    ''' </summary>
    Public Shared Function SELECT_MASCULINO(ByVal fecha As Date) As Boolean
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT MASCULINOS FROM MOVIMIENTOS_FERIADOS WHERE FECHA = @FECHA", cn)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                Return CBool(cmd.ExecuteScalar)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Works like SELECT_MASCULINO on the FEMENINOS column: a date with no row gives False.
    ''' </summary>
    Public Shared Function SELECT_FEMENINO(ByVal fecha As Date) As Boolean
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT FEMENINOS FROM MOVIMIENTOS_FERIADOS WHERE FECHA = @FECHA", cn)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                Return CBool(cmd.ExecuteScalar)
            End Using
        End Using
    End Function
End Class
