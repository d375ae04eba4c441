' Keeps one shared connection that cnnOpen opens from CADENA_CONEXION_SQLSERVER and cnnClose
' closes and clears, plus a shared slot for a transaction.
Imports System.Data.SqlClient
Public Class ocnn

    Public Shared cnn As SqlConnection
    Public Shared trs As SqlTransaction

    Public Shared Sub cnnOpen()
        cnn = New SqlConnection(CADENA_CONEXION_SQLSERVER)
        cnn.Open()
    End Sub

    Public Shared Sub cnnClose()
        cnn.Close()
        cnn = Nothing
    End Sub

End Class
