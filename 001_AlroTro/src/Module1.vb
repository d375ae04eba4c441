' Shared settings and schema-change helpers for a SQL Server database. ParametrosConexionBaseDatos
' fills the server, instance, login, password and database fields. CADENA_CONEXION_SQLSERVER and
' SERVIDOR_SET_CONECTION_CRYSTAL build their text from those fields each time they are read. The
' DROP and ALTER helpers run on the connection of the transaction the caller passes in, so their
' changes commit or roll back with the caller's other work.
Imports System.Data.SqlClient

Public Module Module1

    'the key we are going to use to encrypt/decrypt
    Public Const CONST_KEYDES As String = "CHANGEME"

    Public PATH_ARCHIVOS_DE_PROGRAMA As String

    ''' <summary>
    ''' Written into the USUARIO column by the INSERT and UPDATE methods of the table classes.
    ''' </summary>
    Public USUARIO As String

    ''' <summary>
    ''' All five of these start empty and are filled by ParametrosConexionBaseDatos, which must run
    ''' before anything reads CADENA_CONEXION_SQLSERVER.
    ''' </summary>
    Public SERVIDOR_SQLSERVER As String = ""
    Public INSTANCIA_SQLSERVER As String = ""
    Public LOGIN_NAME_SQLSERVER As String = ""
    Public PASSWORD_SQLSERVER As String = ""
    Public INTEGRATED_SECURITY As Boolean = False
    Public NOMBRE_BASE_DATOS As String = ""

    ''' <summary>
    ''' A condition that is true for every row, so it can stand in a WHERE clause without filtering
    ''' anything.
    ''' </summary>
    Public CONST_FILTRO_NULO As String = "1 = 1"

    ''' <summary>
    ''' Leaves INTEGRATED_SECURITY as it was.
    ''' </summary>
    Public Sub ParametrosConexionBaseDatos(pServidor_sqlserver As String,
                                           pInstancia_sqlserver As String,
                                           pLogin_name_sqlserver As String,
                                           pPassword_sqlserver As String,
                                           pNombre_base_datos As String)
        SERVIDOR_SQLSERVER = pServidor_sqlserver
        INSTANCIA_SQLSERVER = pInstancia_sqlserver
        LOGIN_NAME_SQLSERVER = pLogin_name_sqlserver
        PASSWORD_SQLSERVER = pPassword_sqlserver
        NOMBRE_BASE_DATOS = pNombre_base_datos
    End Sub

    Public ReadOnly Property CADENA_CONEXION_SQLSERVER As String
        Get
            Dim servidor As String

            ' Server "SRV" with instance "INST" gives "SRV\INST". An empty instance gives just
            ' "SRV", which is the default instance.
            If INSTANCIA_SQLSERVER <> "" Then
                servidor = SERVIDOR_SQLSERVER & "\" & INSTANCIA_SQLSERVER
            Else
                servidor = SERVIDOR_SQLSERVER
            End If

            ' MultipleActiveResultSets lets several readers stay open on one connection at once.
            Return "Data Source=" & servidor & "; Initial Catalog = " & NOMBRE_BASE_DATOS & "; MultipleActiveResultSets=True; User ID =" & LOGIN_NAME_SQLSERVER & "; Password =" & PASSWORD_SQLSERVER
        End Get
    End Property

    ''' <summary>
    ''' Uses the same server\instance rule as CADENA_CONEXION_SQLSERVER, but returns only the server
    ''' part.
    ''' </summary>
    Public ReadOnly Property SERVIDOR_SET_CONECTION_CRYSTAL As String
        Get
            Dim servidor As String

            If INSTANCIA_SQLSERVER <> "" Then
                servidor = SERVIDOR_SQLSERVER & "\" & INSTANCIA_SQLSERVER
            Else
                servidor = SERVIDOR_SQLSERVER
            End If
            Return servidor
        End Get
    End Property

    ''' <summary>
    ''' Each helper needs a non-null trs whose connection is open, because the command borrows
    ''' trs.Connection.
    ''' </summary>
    Public Sub DROP_TABLE(trs As SqlClient.SqlTransaction, nombre_tabla As String)
        Dim cadena As String
        cadena = "DROP TABLE " & nombre_tabla
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub DROP_COLUMN(trs As SqlClient.SqlTransaction,
                       nombre_tabla As String,
                       nombre_campo As String)
        Dim cadena As String
        cadena = "ALTER TABLE  " & nombre_tabla & " DROP COLUMN " & nombre_campo
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ALTER_TABLE_RENAME_COLUMN(trs As SqlClient.SqlTransaction,
                                         nombre_tabla As String,
                                         nombre_campo As String,
                                         nuevo_nombre As String)
        Dim cadena As String

        ' sp_rename takes "table.column" as one quoted argument. Table T, column A and new name B
        ' give: sp_rename 'T.A','B', 'COLUMN'.
        cadena = "sp_rename '" & Replace(nombre_tabla & "." & nombre_campo, "'", "''") & "','" & Replace(nuevo_nombre, "'", "''") & "', 'COLUMN'"

        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ALTER_TABLE_ADD_COLUMN(trs As SqlClient.SqlTransaction,
                                      nombre_tabla As String,
                                      nombre_campo As String,
                                      tipo_dato As String)
        Dim cadena As String

        ' tipo_dato is added verbatim after the column name. For example, "NVARCHAR(30)" gives
        ' ALTER TABLE T ADD C NVARCHAR(30).
        cadena = "ALTER TABLE " & nombre_tabla & " ADD " & nombre_campo & " " & tipo_dato
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub ALTER_TABLE_DROP_COLUMN(trs As SqlClient.SqlTransaction,
                                      nombre_tabla As String,
                                      nombre_campo As String)
        Dim cadena As String

        ' Sends the same statement as DROP_COLUMN.
        cadena = "ALTER TABLE " & nombre_tabla & " DROP COLUMN " & nombre_campo
        Using cmd As New SqlCommand(cadena, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
