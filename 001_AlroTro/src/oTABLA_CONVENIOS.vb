Imports System.Data.SqlClient
''' <summary>
''' The collective agreements that TABLA_LEGAJOS.CODIGO_CONVENIO points at; the employee and punch
''' list queries join it for DESCRIPCION.
''' </summary>
Public Class oTABLA_CONVENIOS

    Public Shared Sub [CREATE](trs As SqlTransaction)
        Dim cadena As String = "CREATE TABLE TABLA_CONVENIOS " &
        "(CODIGO SMALLINT NOT NULL," &
        " DESCRIPCION NVARCHAR(50)," &
        " F_ALTA DATETIME," &
        " F_MODI DATETIME," &
        " USUARIO NVARCHAR(30)," &
        " CONSTRAINT PK_TABLA_CONVENIOS PRIMARY KEY CLUSTERED (CODIGO))"
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
