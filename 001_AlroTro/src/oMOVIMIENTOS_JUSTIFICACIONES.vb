' Stores justification entries in MOVIMIENTOS_JUSTIFICACIONES, each keyed by an integer REGISTRO.
' INSERT sets REGISTRO to one more than the current maximum and returns it, and UPDATE and DELETE
' later address the row by that number. Writes run on the caller's SqlTransaction. The EXISTE
' checks and the DESCRIPCION property open their own connection and find rows by employee, date
' and justification type. CADENA_SELECT joins in the employee name and the type description for
' listings.
Imports System.Data.SqlClient

Public Class oMOVIMIENTOS_JUSTIFICACIONES
    ''' <summary>
    ''' The table and index are created on one transaction. REGISTRO is the clustered primary key,
    ''' and the separate LEGAJO index serves the lookups by employee.
    ''' </summary>
    Public Shared Sub CREATE(ByVal trs As SqlTransaction)

        Dim cadena_sql As String

        cadena_sql = "CREATE TABLE MOVIMIENTOS_JUSTIFICACIONES " & _
                     "(REGISTRO INT NOT NULL, " & _
                     "LEGAJO NVARCHAR(12) NOT NULL, " & _
                     "FECHA DATE, " & _
                     "TIPO TINYINT, " & _
                     "COMENTARIOS NVARCHAR(50), " & _
                     "F_ALTA DATETIME, " & _
                     "F_MODI DATETIME, " & _
                     "USUARIO NVARCHAR(30), " & _
                     "CONSTRAINT PK_MOVIMIENTOS_JUSTIFICACIONES PRIMARY KEY CLUSTERED (REGISTRO))"
        Using cmd As New SqlCommand(cadena_sql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd = New SqlCommand("CREATE NONCLUSTERED INDEX " & _
                                   "IX_MOVIMIENTOS_JUSTIFICACIONES ON " & _
                                   "MOVIMIENTOS_JUSTIFICACIONES (LEGAJO)", trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The LEFT JOINs keep justifications whose employee or type has no matching row; NOMBRE or
    ''' DESCRIPCION_TIPO_JUSTIFICACION is then NULL.
    ''' </summary>
    Public Shared CADENA_SELECT As String = "SELECT MOVIMIENTOS_JUSTIFICACIONES.*, " & _
                                            "TABLA_LEGAJOS.NOMBRE, " & _
                                            "TIPOS_JUSTIFICACION.DESCRIPCION AS DESCRIPCION_TIPO_JUSTIFICACION " & _
                                            "FROM ((MOVIMIENTOS_JUSTIFICACIONES LEFT JOIN TABLA_LEGAJOS ON TABLA_LEGAJOS.LEGAJO = " & _
                                            "MOVIMIENTOS_JUSTIFICACIONES.LEGAJO) LEFT JOIN TIPOS_JUSTIFICACION ON " & _
                                            "TIPOS_JUSTIFICACION.TIPO = MOVIMIENTOS_JUSTIFICACIONES.TIPO)"

    ''' <summary>
    ''' Reads the maximum key and inserts with two statements on the same transaction, then returns
    ''' the new REGISTRO so the caller can refer to the row.
    ''' </summary>
    Public Shared Function INSERT(ByVal trs As SqlTransaction, ByVal legajo As String, ByVal fecha As Date, _
                                  ByVal tipo As mTipos.TiposJustificacionENUM, ByVal comentarios As String) As Integer

        Dim registro As Integer

        ' MAX over an empty table still returns one row, holding NULL, which maps to 1. Otherwise
        ' the maximum plus one is used: a maximum of 41 gives 42.
        Using cmd As New SqlCommand("SELECT MAX(REGISTRO) FROM MOVIMIENTOS_JUSTIFICACIONES", trs.Connection, trs)
            Dim dr As SqlDataReader

            dr = cmd.ExecuteReader()
            If dr.Read() = True Then
                If dr.Item(0) IsNot DBNull.Value Then
                    registro = CInt(dr.Item(0)) + 1
                Else
                    registro = 1
                End If
            Else
                registro = 1
            End If
            ' The reader is closed before the INSERT because, with default connection settings, a
            ' second command cannot run while a reader is open on the same connection.
            dr.Close()
        End Using

        Using cmd As New SqlCommand("INSERT INTO MOVIMIENTOS_JUSTIFICACIONES " & _
                                    "(REGISTRO, LEGAJO, FECHA, TIPO, COMENTARIOS, F_ALTA, USUARIO) VALUES " & _
                                    "(@REGISTRO, @LEGAJO, @FECHA, @TIPO, @COMENTARIOS, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            ' The enum value is sent as its underlying number and compared with the TINYINT TIPO
            ' column.
            cmd.Parameters.AddWithValue("@TIPO", tipo)
            cmd.Parameters.AddWithValue("@COMENTARIOS", comentarios)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now())
            ' USUARIO is not a parameter of this method; it is the value in scope.
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using

        Return registro

    End Function

    ''' <summary>
    ''' Finds the row by REGISTRO alone, so employee, date and type can all be changed. F_ALTA keeps
    ''' its value, while F_MODI and USUARIO are refreshed.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlTransaction, ByVal registro As Integer, ByVal legajo As String, ByVal fecha As Date, _
                             ByVal tipo As mTipos.TiposJustificacionENUM, ByVal comentarios As String)

        Using cmd = New SqlCommand("UPDATE MOVIMIENTOS_JUSTIFICACIONES SET " & _
                                   "LEGAJO = @LEGAJO, " & _
                                   "FECHA = @FECHA, " & _
                                   "TIPO = @TIPO, " & _
                                   "COMENTARIOS = @COMENTARIOS, " & _
                                   "F_MODI = @F_MODI, " & _
                                   "USUARIO = @USUARIO " & _
                                   "WHERE REGISTRO = @REGISTRO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@TIPO", tipo)
            cmd.Parameters.AddWithValue("@COMENTARIOS", comentarios)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now())
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' True when at least one justification of this type exists for the employee on that date. No
    ''' constraint makes that combination unique, so several such rows may exist.
    ''' </summary>
    Public Shared Function EXISTE(ByVal legajo As String, ByVal fecha As Date, ByVal tipo As mTipos.TiposJustificacionENUM) As Boolean

        Dim cantidad As Integer

        Using cnn As New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_JUSTIFICACIONES " & _
                                                  "WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA AND TIPO = @TIPO", cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cmd.Parameters.AddWithValue("@FECHA", fecha)
                cmd.Parameters.AddWithValue("@TIPO", tipo)
                cantidad = cmd.ExecuteScalar()
                If cantidad > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when the employee has any justification at all, whatever its date or type.
    ''' </summary>
    Public Shared Function EXISTE_LEGAJO(ByVal legajo As String) As Boolean

        Dim cantidad As Integer

        Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cnn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM MOVIMIENTOS_JUSTIFICACIONES " & _
                                        "WHERE LEGAJO = @LEGAJO", cnn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                cantidad = cmd.ExecuteScalar()
                If cantidad > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' T-SQL allows DELETE without FROM. An unknown REGISTRO deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlTransaction, ByVal registro As Integer)

        Using cmd As New SqlCommand("DELETE MOVIMIENTOS_JUSTIFICACIONES WHERE REGISTRO = @REGISTRO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Returns COMENTARIOS from the first row read. A NULL column becomes an empty string because
    ''' DBNull's ToString returns one, and no match also gives an empty string.
    ''' </summary>
    Public Shared ReadOnly Property DESCRIPCION(ByVal legajo As String, ByVal fecha As Date, ByVal tipo As mTipos.TiposJustificacionENUM) As String
        Get
            Using cnn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
                cnn.Open()
                Using cmd As New SqlCommand("SELECT COMENTARIOS FROM MOVIMIENTOS_JUSTIFICACIONES " & _
                                            "WHERE LEGAJO = @LEGAJO AND FECHA = @FECHA AND TIPO = @TIPO", cnn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    cmd.Parameters.AddWithValue("@FECHA", fecha)
                    cmd.Parameters.AddWithValue("@TIPO", tipo)
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim resultado As String
                    If dr.Read Then
                        resultado = dr(0).ToString
                    Else
                        resultado = ""
                    End If
                    dr.Close()
                    Return resultado
                End Using
            End Using
        End Get
    End Property
End Class
