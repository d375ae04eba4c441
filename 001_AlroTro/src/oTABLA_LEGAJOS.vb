''' <summary>
''' Manages the employee table keyed by LEGAJO: it creates the table, writes rows inside a
''' transaction the caller passes in, and reads one column per employee through separate
''' connections. DELETE also removes the employee's rows from four movement tables on the same
''' transaction, so a caller that rolls back on error keeps all five tables consistent. Empty area
''' and group codes, and the SHORT_VACIO clock code, are written as NULL. SELECT_CODIGO_RELOJ maps a
''' NULL clock code back to SHORT_VACIO. SQL returns a joined listing with the description of each
''' code beside the employee's columns.
''' </summary>
Public Class oTABLA_LEGAJOS

    ''' <summary>
    ''' LEGAJO, up to 12 characters, is the primary key; with no index type named, SQL Server makes
    ''' it clustered. No foreign keys are declared for the area, group, clock or agreement codes, so
    ''' the server accepts codes that have no row in their lookup tables.
    ''' </summary>
    Public Shared Sub CREATE(ByVal trs As SqlClient.SqlTransaction)
        Dim sSql As String = "CREATE TABLE " & _
                    "TABLA_LEGAJOS (" & _
                    "LEGAJO NVARCHAR(12) NOT NULL, " & _
                    "NOMBRE NVARCHAR(50), " & _
                    "NUMERO_DOCUMENTO NVARCHAR(11), " & _
                    "TIPO_SEXO TINYINT, " & _
                    "CODIGO_AREA NVARCHAR(10), " & _
                    "CODIGO_GRUPO NVARCHAR(10), " & _
                    "CODIGO_RELOJ SMALLINT, " & _
                    "CODIGO_CONVENIO SMALLINT, " & _
                    "TIPO_HORARIO TINYINT, " & _
                    "PROCESAR_TURNOS_FLEXIBLES BIT, " & _
                    "CONTABILIZAR_HORAS_EXTRAS BIT, " & _
                    "EXPORTAR_NOVEDADES BIT, " & _
                    "OBSERVACIONES NVARCHAR(128), " & _
                    "ACTIVO BIT, " & _
                    "F_ALTA DATETIME, " & _
                    "F_MODI DATETIME, " & _
                    "USUARIO NVARCHAR(30), " & _
                    "CONSTRAINT PK_TABLA_LEGAJOS PRIMARY KEY (LEGAJO))"

        ' Runs in the caller's transaction, and the server raises an error if the table already
        ' exists.
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sSql, trs.Connection, trs)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Every join is a LEFT JOIN, so each employee appears even when a code is NULL or has no
    ''' match; the matching DESCRIPCION_* column is then NULL. The lookup tables are not created by
    ''' this class.
    ''' </summary>
    Public Shared ReadOnly Property SQL() As String
        Get
            Return "SELECT TABLA_LEGAJOS.*, TABLA_AREAS.DESCRIPCION AS DESCRIPCION_AREA, TABLA_GRUPOS.DESCRIPCION AS DESCRIPCION_GRUPO, TABLA_RELOJES.DESCRIPCION AS DESCRIPCION_RELOJ, TABLA_CONVENIOS.DESCRIPCION AS DESCRIPCION_CONVENIO, TIPOS_SEXO.DESCRIPCION AS DESCRIPCION_SEXO, TIPOs_HORARIO.DESCRIPCION AS DESCRIPCION_TIPO_HORARIO FROM TABLA_LEGAJOS LEFT JOIN TABLA_AREAS ON TABLA_AREAS.CODIGO = TABLA_LEGAJOS.CODIGO_AREA LEFT JOIN TABLA_GRUPOS ON TABLA_GRUPOS.CODIGO = TABLA_LEGAJOS.CODIGO_GRUPO LEFT JOIN TABLA_RELOJES ON TABLA_RELOJES.CODIGO = TABLA_LEGAJOS.CODIGO_RELOJ LEFT JOIN TABLA_CONVENIOS ON TABLA_CONVENIOS.CODIGO = TABLA_LEGAJOS.CODIGO_CONVENIO LEFT JOIN TIPOS_SEXO ON TIPOS_SEXO.TIPO = TABLA_LEGAJOS.TIPO_SEXO LEFT JOIN TIPOS_HORARIO ON TIPOS_HORARIO.TIPO = TABLA_LEGAJOS.TIPO_HORARIO"
        End Get
    End Property
    Public Shared Sub INSERT(ByVal trs As SqlClient.SqlTransaction, ByVal legajo As String, ByVal nombre As String, ByVal numero_documento As String, ByVal tipo_sexo As mTipos.TiposSexoENUM, ByVal contabilizar_horas_extras As Boolean, ByVal codigo_area As String, ByVal codigo_grupo As String, ByVal codigo_reloj As Short, ByVal tipo_horario As mTipos.TiposHorarioENUM, ByVal codigo_convenio As Short, ByVal exportar_novedades As Boolean, ByVal comentarios As String, ByVal activo As Boolean)
        ' The parameters are bound by name, so the order of the AddWithValue calls below doesn't
        ' have to follow the column list. PROCESAR_TURNOS_FLEXIBLES is not in the list, so a new
        ' row leaves it NULL.
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("INSERT INTO TABLA_LEGAJOS (LEGAJO, NOMBRE, NUMERO_DOCUMENTO, TIPO_SEXO, CONTABILIZAR_HORAS_EXTRAS, CODIGO_AREA, CODIGO_GRUPO, CODIGO_RELOJ, TIPO_HORARIO, CODIGO_CONVENIO, EXPORTAR_NOVEDADES, OBSERVACIONES, ACTIVO, F_ALTA, USUARIO) VALUES (@LEGAJO, @NOMBRE, @NUMERO_DOCUMENTO, @TIPO_SEXO, @CONTABILIZAR_HORAS_EXTRAS, @CODIGO_AREA, @CODIGO_GRUPO, @CODIGO_RELOJ, @TIPO_HORARIO, @CODIGO_CONVENIO, @EXPORTAR_NOVEDADES, @OBSERVACIONES, @ACTIVO, @F_ALTA, @USUARIO)", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@NOMBRE", nombre)
            ' The enum is sent as its underlying number into a TINYINT column, so only values from
            ' 0 to 255 fit.
            cmd.Parameters.AddWithValue("@TIPO_SEXO", tipo_sexo)
            cmd.Parameters.AddWithValue("@CONTABILIZAR_HORAS_EXTRAS", contabilizar_horas_extras)
            cmd.Parameters.AddWithValue("@NUMERO_DOCUMENTO", numero_documento)
            ' For example, codigo_area = "" stores NULL. SQL's LEFT JOIN then gives a NULL
            ' DESCRIPCION_AREA, and the CODIGO_AREA property returns "" because DBNull.ToString is
            ' empty, so the empty value survives the round trip.
            If codigo_area <> "" Then
                cmd.Parameters.AddWithValue("@CODIGO_AREA", codigo_area)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_AREA", DBNull.Value)
            End If
            If codigo_grupo <> "" Then
                cmd.Parameters.AddWithValue("@CODIGO_GRUPO", codigo_grupo)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_GRUPO", DBNull.Value)
            End If
            ' SHORT_VACIO is the in-memory marker for no clock. It is stored as NULL, and
            ' SELECT_CODIGO_RELOJ turns NULL back into SHORT_VACIO.
            If codigo_reloj <> mTipos.SHORT_VACIO Then
                cmd.Parameters.AddWithValue("@CODIGO_RELOJ", codigo_reloj)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_RELOJ", DBNull.Value)
            End If
            cmd.Parameters.AddWithValue("@TIPO_HORARIO", tipo_horario)
            ' Unlike the clock code, the agreement code is written exactly as given, with no
            ' mapping to NULL.
            cmd.Parameters.AddWithValue("@CODIGO_CONVENIO", codigo_convenio)
            cmd.Parameters.AddWithValue("@EXPORTAR_NOVEDADES", exportar_novedades)
            ' The comentarios argument fills the OBSERVACIONES column, which SELECT_OBSERVACIONES
            ' reads back.
            cmd.Parameters.AddWithValue("@OBSERVACIONES", comentarios)
            cmd.Parameters.AddWithValue("@ACTIVO", activo)
            ' The creation stamp uses the client clock; F_MODI stays NULL until an UPDATE.
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Overwrites every editable column of the row but not LEGAJO, which is the key, and not F_ALTA
    ''' or PROCESAR_TURNOS_FLEXIBLES. An unknown legajo updates zero rows without error.
    ''' </summary>
    Public Shared Sub UPDATE(ByVal trs As SqlClient.SqlTransaction, ByVal legajo As String, ByVal nombre As String, ByVal numero_documento As String, ByVal tipo_sexo As mTipos.TiposSexoENUM, ByVal contabilizar_horas_extras As Boolean, ByVal codigo_area As String, ByVal codigo_grupo As String, ByVal codigo_reloj As Short, ByVal tipo_horario As mTipos.TiposHorarioENUM, ByVal codigo_convenio As Short, ByVal exportar_novedades As Boolean, ByVal comentarios As String, ByVal activo As Boolean)
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("UPDATE TABLA_LEGAJOS SET NOMBRE = @NOMBRE, NUMERO_DOCUMENTO = @NUMERO_DOCUMENTO, TIPO_SEXO = @TIPO_SEXO, CONTABILIZAR_HORAS_EXTRAS = @CONTABILIZAR_HORAS_EXTRAS, CODIGO_AREA = @CODIGO_AREA, CODIGO_GRUPO = @CODIGO_GRUPO, CODIGO_RELOJ = @CODIGO_RELOJ, TIPO_HORARIO = @TIPO_HORARIO, CODIGO_CONVENIO = @CODIGO_CONVENIO, EXPORTAR_NOVEDADES = @EXPORTAR_NOVEDADES, OBSERVACIONES = @OBSERVACIONES, ACTIVO = @ACTIVO, F_MODI = @F_MODI, USUARIO = @USUARIO WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.Parameters.AddWithValue("@NOMBRE", nombre)
            cmd.Parameters.AddWithValue("@NUMERO_DOCUMENTO", numero_documento)
            cmd.Parameters.AddWithValue("@TIPO_SEXO", tipo_sexo)
            cmd.Parameters.AddWithValue("@CONTABILIZAR_HORAS_EXTRAS", contabilizar_horas_extras)
            ' As in INSERT, an empty or Nothing area or group code is stored as NULL.
            If codigo_area <> "" Then
                cmd.Parameters.AddWithValue("@CODIGO_AREA", codigo_area)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_AREA", DBNull.Value)
            End If
            If codigo_grupo <> "" Then
                cmd.Parameters.AddWithValue("@CODIGO_GRUPO", codigo_grupo)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_GRUPO", DBNull.Value)
            End If
            ' The clock code gets the same SHORT_VACIO-to-NULL mapping as in INSERT.
            If codigo_reloj <> mTipos.SHORT_VACIO Then
                cmd.Parameters.AddWithValue("@CODIGO_RELOJ", codigo_reloj)
            Else
                cmd.Parameters.AddWithValue("@CODIGO_RELOJ", DBNull.Value)
            End If
            cmd.Parameters.AddWithValue("@TIPO_HORARIO", tipo_horario)
            cmd.Parameters.AddWithValue("@CODIGO_CONVENIO", codigo_convenio)
            cmd.Parameters.AddWithValue("@EXPORTAR_NOVEDADES", exportar_novedades)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", comentarios)
            cmd.Parameters.AddWithValue("@ACTIVO", activo)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Deletes the employee, then that LEGAJO's rows in MOVIMIENTOS_FICHADAS, MOVIMIENTOS_JORNADAS,
    ''' MOVIMIENTOS_JUSTIFICACIONES and MOVIMIENTOS_LICENCIAS. All five statements share the
    ''' caller's transaction, so a rollback after any failure restores all of them. An unknown
    ''' legajo deletes nothing and raises no error, and each of the four tables must exist or its
    ''' statement throws.
    ''' </summary>
    Public Shared Sub DELETE(ByVal trs As SqlClient.SqlTransaction, ByVal legajo As String)
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("DELETE FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("DELETE FROM MOVIMIENTOS_FICHADAS WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("DELETE FROM MOVIMIENTOS_JORNADAS WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("DELETE FROM MOVIMIENTOS_JUSTIFICACIONES WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("DELETE FROM MOVIMIENTOS_LICENCIAS WHERE LEGAJO = @LEGAJO", trs.Connection, trs)
            cmd.Parameters.AddWithValue("@LEGAJO", legajo)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' LEGAJO is the primary key, so the count is 0 or 1.
    ''' </summary>
    Public Shared Function EXISTE(ByVal legajo As String) As Boolean
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT COUNT(*) FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                If CInt(cmd.ExecuteScalar) > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The legajo must exist: for an unknown one ExecuteScalar returns Nothing, and calling
    ''' ToString on it throws a NullReferenceException. A NULL NOMBRE comes back as DBNull and
    ''' yields "".
    ''' </summary>
    Public Shared Function SELECT_NOMBRE(ByVal legajo As String) As String
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT NOMBRE FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Return cmd.ExecuteScalar.ToString
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Has the same precondition as SELECT_NOMBRE: an unknown legajo throws, and a NULL
    ''' OBSERVACIONES yields "".
    ''' </summary>
    Public Shared Function SELECT_OBSERVACIONES(ByVal legajo As String) As String
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT OBSERVACIONES FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Return cmd.ExecuteScalar.ToString
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Reads through a data reader, so an unknown legajo gives "" instead of throwing. A NULL area,
    ''' which is stored for empty codes, also gives "" through DBNull.ToString, so the two cases
    ''' look the same.
    ''' </summary>
    Public Shared ReadOnly Property CODIGO_AREA(ByVal legajo As String) As String
        Get
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT CODIGO_AREA FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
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
    ''' <summary>
    ''' Works like CODIGO_AREA on CODIGO_GRUPO: both an unknown legajo and a NULL group give "".
    ''' </summary>
    Public Shared ReadOnly Property CODIGO_GRUPO(ByVal legajo As String) As String
        Get
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT CODIGO_GRUPO FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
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
    ''' <summary>
    ''' The result of Read is not checked, so the legajo must exist; with no row, dr(0) throws an
    ''' InvalidOperationException. INSERT and UPDATE always set this column, so rows written by them
    ''' never hand CBool a NULL.
    ''' </summary>
    Public Shared ReadOnly Property EXPORTAR_NOVEDADES(ByVal legajo As String) As Boolean
        Get
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT EXPORTAR_NOVEDADES FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    dr.Read()
                    Dim resultado As Boolean = CBool(dr(0))
                    dr.Close()
                    Return resultado
                End Using
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Both a missing employee and a NULL clock code return SHORT_VACIO, which reverses the mapping
    ''' in INSERT and UPDATE. For example, an INSERT with codigo_reloj = SHORT_VACIO stores NULL,
    ''' and this function returns SHORT_VACIO again.
    ''' </summary>
    Public Shared Function SELECT_CODIGO_RELOJ(ByVal legajo As String) As Short
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT CODIGO_RELOJ FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                Dim resultado As Short
                If dr.Read Then
                    If dr(0) IsNot DBNull.Value Then
                        resultado = CShort(dr(0))
                    Else
                        resultado = mTipos.SHORT_VACIO
                    End If
                Else
                    resultado = mTipos.SHORT_VACIO
                End If
                dr.Close()
                Return resultado
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Has the same precondition as EXPORTAR_NOVEDADES: with no row, dr(0) throws. INSERT and
    ''' UPDATE always write this column.
    ''' </summary>
    Public Shared ReadOnly Property CONTABILIZAR_HORAS_EXTRAS(ByVal legajo As String) As Boolean
        Get
            Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
                cn.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT CONTABILIZAR_HORAS_EXTRAS FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                    cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    dr.Read()
                    Dim resultado As Boolean = CBool(dr(0))
                    dr.Close()
                    Return resultado
                End Using
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Reads the TINYINT as a Byte and casts it to the enum without a range check, so a number with
    ''' no matching member yields an unnamed enum value. The legajo must exist, or dr(0) throws.
    ''' </summary>
    Public Shared Function SELECT_TIPO_HORARIO(ByVal legajo As String) As mTipos.TiposHorarioENUM
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT TIPO_HORARIO FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                dr.Read()
                Dim resultado As mTipos.TiposHorarioENUM = CType(CByte(dr(0)), mTipos.TiposHorarioENUM)
                dr.Close()
                Return resultado
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Neither INSERT nor UPDATE here writes this column. An unknown legajo gives Nothing, which
    ''' CBool turns into False, while a NULL value gives DBNull, which CBool can't convert.
    ''' </summary>
    Public Shared Function SELECT_PROCESAR_TURNOS_FLEXIBLES(ByVal legajo As String) As Boolean
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT PROCESAR_TURNOS_FLEXIBLES FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Return CBool(cmd.ExecuteScalar)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Only a NULL column maps to SHORT_VACIO. For an unknown legajo, ExecuteScalar returns
    ''' Nothing, which is not DBNull.Value, so CShort(Nothing) returns 0.
    ''' </summary>
    Public Shared Function SELECT_CODIGO_CONVENIO(ByVal legajo As String) As Short
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT CODIGO_CONVENIO FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Dim obj As Object = cmd.ExecuteScalar
                If obj IsNot DBNull.Value Then
                    Return CShort(obj)
                Else
                    Return mTipos.SHORT_VACIO
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' For an unknown legajo, CByte(Nothing) is 0, so the result is the enum value 0. A NULL
    ''' TIPO_SEXO gives DBNull, which CByte can't convert.
    ''' </summary>
    Public Shared Function SELECT_TIPO_SEXO(ByVal legajo As String) As mTipos.TiposSexoENUM
        Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT TIPO_SEXO FROM TABLA_LEGAJOS WHERE LEGAJO = @LEGAJO", cn)
                cmd.Parameters.AddWithValue("@LEGAJO", legajo)
                Return CType(CByte(cmd.ExecuteScalar), mTipos.TiposSexoENUM)
            End Using
        End Using
    End Function
End Class
