Imports AlroTro

''' <summary>
''' AlroTro's connection, administration, schema changes, lookup tables, settings, clocks and
''' version, each on a fresh database of the SQL Server stand-in.
''' </summary>
Public Class AlroTroTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test builds its own database.
    ''' The connection string checked below names that database, so creating it leaves the shared
    ''' connection settings pointing there.
    ''' </summary>
    Private ReadOnly base As String = BaseTP.Nueva()

    <Fact>
    Public Sub Conexion_arma_la_cadena_y_abre_la_conexion_compartida()
        ' The server kept in the settings is the server and the instance joined by a backslash.
        ' When the instance is empty, the server is used alone, as the end of this test shows.
        Assert.Equal(SERVIDOR & "\" & INSTANCIA, SERVIDOR_SET_CONECTION_CRYSTAL)
        ' The string is compared character for character, including the spaces around each "=", so
        ' any change to how it is put together breaks this test.
        Assert.Equal("Data Source=" & SERVIDOR & "\" & INSTANCIA & "; Initial Catalog = " & base & "; MultipleActiveResultSets=True; User ID =" & LOGIN & "; Password =" & PASSWORD, CADENA_CONEXION_SQLSERVER)

        ' cnnOpen opens the shared connection on the new database. After cnnClose the connection
        ' field must be Nothing, not only closed.
        ocnn.cnnOpen()
        Assert.Equal(base, ocnn.cnn.Database)
        ocnn.cnnClose()
        Assert.Null(ocnn.cnn)

        ' With an empty instance, no backslash is added. The clock count of two shows that the
        ' settings still reach the same database, which was created with two clocks.
        ParametrosConexionBaseDatos(SERVIDOR, "", LOGIN, PASSWORD, base)
        Assert.Equal(SERVIDOR, SERVIDOR_SET_CONECTION_CRYSTAL)
        Assert.Equal(2, oTABLA_RELOJES.SELECT_COUNT())
    End Sub

    <Fact>
    Public Sub Administracion_crea_comprueba_respalda_y_cambia_la_clave()
        ' EXISTE_DATABASE is not given a database name. The database it looks for comes from the
        ' shared NOMBRE_BASE_DATOS, as switching that setting shows.
        Assert.True(mTP.EXISTE_DATABASE(SERVIDOR, INSTANCIA, LOGIN, PASSWORD))
        ' Pointing the setting at a name that was never created makes the same call return False.
        ' The setting is put back at once because later steps depend on it.
        NOMBRE_BASE_DATOS = "NO_EXISTE"
        Assert.False(mTP.EXISTE_DATABASE(SERVIDOR, INSTANCIA, LOGIN, PASSWORD))
        NOMBRE_BASE_DATOS = base

        ' Asking to create a database under the name this test already uses is rejected with an
        ' SqlException, not skipped quietly. The test pins the error number it carries.
        Dim ex = Assert.Throws(Of SqlException)(Sub() mTP.CREATE_DATABASE(SERVIDOR, INSTANCIA, base, Path.GetTempPath(), LOGIN, PASSWORD))
        Assert.Equal(1801, ex.Number)

        ' BACKUP_DATABASE takes only the folder. The file name is the current database name, an
        ' underscore, today's date as yyyyMMdd, and .BAK.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "respaldos")
        mTP.BACKUP_DATABASE(carpeta)
        Assert.True(File.Exists(Path.Combine(carpeta, base & "_" & Format(Date.Today, "yyyyMMdd") & ".BAK")))

        ' A login the server does not know is refused, even with an empty password.
        Assert.Equal(18456, Assert.Throws(Of SqlException)(Function() mTP.EXISTE_DATABASE(SERVIDOR, INSTANCIA, "NO_EXISTE", "")).Number)

        ' The password change is undone in Finally, so a failed assertion cannot leave the login
        ' unusable for the other tests, which all log in with PASSWORD.
        Try
            mTP.CAMBIAR_PASSWORD_LOGIN(SERVIDOR, INSTANCIA, LOGIN, "Nueva#Clave2")
            Assert.True(mTP.EXISTE_DATABASE(SERVIDOR, INSTANCIA, LOGIN, "Nueva#Clave2"))
            ' Pooled connections stay logged in with the old password, as on SQL Server.
            SqlConnection.ClearAllPools()
            ' Once the pools are cleared, the old password is refused with the same number as an
            ' unknown login.
            Dim rechazo = Assert.Throws(Of SqlException)(Function() mTP.EXISTE_DATABASE(SERVIDOR, INSTANCIA, LOGIN, PASSWORD))
            Assert.Equal(18456, rechazo.Number)
        Finally
            ' Back to the password that later tests log in with; the pool forgets the refusal it keeps.
            ParametrosConexionBaseDatos(SERVIDOR, INSTANCIA, LOGIN, "Nueva#Clave2", base)
            ' At this point the login accepts only the new password, which is why the settings
            ' just above carry it. The next line puts back the usual password for the connections
            ' that follow.
            mTP.CAMBIAR_PASSWORD_LOGIN(SERVIDOR, INSTANCIA, LOGIN, PASSWORD)
            ParametrosConexionBaseDatos(SERVIDOR, INSTANCIA, LOGIN, PASSWORD, base)
            SqlConnection.ClearAllPools()
        End Try
    End Sub

    <Fact>
    Public Sub Esquema_agrega_renombra_y_quita_columnas_y_tablas()
        ' EnTransaccion commits only after every step has run. Each rename works on a column added
        ' earlier in the same uncommitted transaction.
        EnTransaccion(Sub(trs)
                          ALTER_TABLE_ADD_COLUMN(trs, "TABLA_AREAS", "NOTA", "NVARCHAR(50) NULL")
                          ALTER_TABLE_RENAME_COLUMN(trs, "TABLA_AREAS", "NOTA", "NOTAS")
                          ALTER_TABLE_ADD_COLUMN(trs, "TABLA_AREAS", "F_REVISION", "DATE NULL")
                          ALTER_TABLE_RENAME_COLUMN(trs, "TABLA_AREAS", "F_REVISION", "F_CONTROL")
                      End Sub)
        ' Tabla reads through a connection of its own, so the column shows up only because the
        ' transaction was committed.
        Assert.Contains("NOTAS", Tabla("SELECT * FROM TABLA_AREAS").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))

        EnTransaccion(Sub(trs)
                          ALTER_TABLE_DROP_COLUMN(trs, "TABLA_AREAS", "NOTAS")
                          ALTER_TABLE_DROP_COLUMN(trs, "TABLA_AREAS", "F_CONTROL")
                          ' DROP_COLUMN removes USUARIO, a column the table already had when the
                          ' database was created, next to the two columns this test added.
                          DROP_COLUMN(trs, "TABLA_AREAS", "USUARIO")
                          DROP_TABLE(trs, "TABLA_CONVENIOS")
                      End Sub)
        Dim columnas = Tabla("SELECT * FROM TABLA_AREAS").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
        Assert.DoesNotContain("NOTAS", columnas)
        Assert.DoesNotContain("USUARIO", columnas)
        Assert.DoesNotContain("F_CONTROL", columnas)
        ' Any query on the dropped table now raises an SqlException, and the test checks its
        ' number.
        Assert.Equal(208, Assert.Throws(Of SqlException)(Function() Tabla("SELECT * FROM TABLA_CONVENIOS")).Number)
    End Sub

    <Fact>
    Public Sub Tablas_de_tipos_se_llenan_al_crearse()
        ' The lookup tables are filled when the database is created, so these reads need no
        ' inserts of their own.
        Assert.Equal("Lunes", oTIPOS_DIA_SEMANA.DESCRIPCION(TiposDiaSemanaENUM.Lunes))
        ' Domingo2 is also described as "Domingo", and TIPOS_DIA_SEMANA holds eight rows, one more
        ' than the days of a week.
        Assert.Equal("Domingo", oTIPOS_DIA_SEMANA.DESCRIPCION(TiposDiaSemanaENUM.Domingo2))
        Assert.Equal("ZK", oTIPOS_RELOJ.DESCRIPCION(TiposRelojENUM.ZK))
        ' For these types only a non-empty text is required, so their wording can change without
        ' breaking the test.
        Assert.NotEqual("", oTIPOS_HORARIO.COMENTARIOS(TiposHorarioENUM.Flexible))
        Assert.NotEqual("", oTIPOS_ALGORITMO_FLEXIBLE.COMENTARIOS(TiposAlgoritmosFlexibleENUM.Inteligente))
        Assert.NotEqual("", oTIPOS_FICHADA.DESCRIPCION(TiposFichadaENUM.Entrada))
        Assert.NotEqual("", oTIPOS_REGISTRO_FICHADA.DESCRIPCION(TiposRegistroFichadaENUM.Automatico))
        Assert.NotEqual("", oTIPOS_SEXO.DESCRIPCION(TiposSexoENUM.Femenino))
        Assert.NotEqual("", oTIPOS_JUSTIFICACION.DESCRIPCION(TiposJustificacionENUM.Permiso_llegar_tarde))
        Assert.NotEqual("", oTIPOS_HORA_FIN_SEMANA.DESCRIPCION(TiposHoraFinSemanaENUM.HorasExtras))
        Assert.NotEqual("", oTIPOS_APAREO_FICHADA.DESCRIPCION(TiposApareoFichadas.EntradaHorarioFijo))
        Assert.Equal(8, Tabla("SELECT * FROM TIPOS_DIA_SEMANA").Rows.Count)
    End Sub

    <Fact>
    Public Sub Parametros_de_la_empresa_se_leen_y_cambian()
        ' The company name, the single parameters row and these defaults come from the creation in
        ' BaseTP.Nueva.
        Assert.Equal("Empresa de Prueba", oTABLA_PARAMETROS.NOMBRE_EMPRESA)
        Assert.Equal(1, oTABLA_PARAMETROS.COUNT)
        Assert.Equal(TimeSpan.Parse("21:00"), oTABLA_PARAMETROS.HORA_NOCHE_DESDE)
        Assert.Equal(TimeSpan.Parse("06:00"), oTABLA_PARAMETROS.HORA_NOCHE_HASTA)
        Assert.Equal(0.5D, oTABLA_PARAMETROS.HORAS_EXTRAS_MINIMAS)
        Assert.Equal(TiposAlgoritmosFlexibleENUM.Inteligente, oTABLA_PARAMETROS.SELECT_TIPO_ALGORITMO_FLEXIBLE())
        Assert.False(oTABLA_PARAMETROS.SELECT_REDUCIR_JORNADA_FINSEMANA())

        EnTransaccion(Sub(trs)
                          ' Nothing as the company name reads back as an empty string, not as
                          ' Nothing.
                          oTABLA_PARAMETROS.UPDATE_NOMBRE_EMPERSA(trs, Nothing)
                          oTABLA_PARAMETROS.UPDATE_HORA_NOCHE_DESDE(trs, TimeSpan.Parse("22:30"))
                          oTABLA_PARAMETROS.UPDATE_HORA_SABADO_DESCANSO_COMIENZA(trs, TimeSpan.Parse("12:00"))
                          oTABLA_PARAMETROS.UPDATE_TOLERANCIA_ENTRADA(trs, 5)
                          oTABLA_PARAMETROS.UPDATE_TOLERANCIA_SALIDA(trs, 10)
                          oTABLA_PARAMETROS.UPDATE_TIPO_ALGORITMO_FLEXIBLE(trs, TiposAlgoritmosFlexibleENUM.Manual)
                          oTABLA_PARAMETROS.UPDATE_REDONDEO_HORAS(trs, 0.25D)
                          oTABLA_PARAMETROS.UPDATE_REDUCIR_JORNADA_FINSEMANA(trs, True)
                      End Sub)
        ' All eight updates were committed together, and each value is read back outside the
        ' transaction.
        Assert.Equal("", oTABLA_PARAMETROS.NOMBRE_EMPRESA)
        Assert.Equal(TimeSpan.Parse("22:30"), oTABLA_PARAMETROS.HORA_NOCHE_DESDE)
        Assert.Equal(TimeSpan.Parse("12:00"), oTABLA_PARAMETROS.HORA_SABADO_DESCANSO_COMIENZA)
        ' The tolerances read back as Short, hence the S suffix on the expected values.
        Assert.Equal(5S, oTABLA_PARAMETROS.TOLERANCIA_ENTRADA)
        Assert.Equal(10S, oTABLA_PARAMETROS.TOLERANCIA_SALIDA)
        Assert.Equal(TiposAlgoritmosFlexibleENUM.Manual, oTABLA_PARAMETROS.SELECT_TIPO_ALGORITMO_FLEXIBLE())
        Assert.Equal(0.25D, oTABLA_PARAMETROS.SELECT_REDONDEO_HORAS())
        Assert.True(oTABLA_PARAMETROS.SELECT_REDUCIR_JORNADA_FINSEMANA())
    End Sub

    <Fact>
    Public Sub Relojes_se_agregan_cambian_y_quitan()
        ' Clocks 1 and 2 are the ones passed to the creation program in BaseTP.Nueva.
        Assert.Equal("Entrada", oTABLA_RELOJES.DESCRIPCION(1))
        Assert.Equal("127.0.0.1", oTABLA_RELOJES.IP(1))
        Assert.Equal(4370, oTABLA_RELOJES.PUERTO(1))
        ' TIPO_RELOJ returns a Short, so the enum value is converted before comparing.
        Assert.Equal(CShort(TiposRelojENUM.Anviz), oTABLA_RELOJES.TIPO_RELOJ(2))

        EnTransaccion(Sub(trs)
                          oTABLA_RELOJES.INSERT(trs, 3, "Depósito", "10.0.0.3", 4370, TiposRelojENUM.ZK)
                          oTABLA_RELOJES.UPDATE(trs, 1, "Portón", "10.0.0.1", 5005, TiposRelojENUM.Anviz)
                          oTABLA_RELOJES.DELETE(trs, 2)
                      End Sub)
        ' Two clocks at the start, plus the one added and minus the one deleted, leave two.
        Assert.Equal(2, oTABLA_RELOJES.SELECT_COUNT())
        Assert.False(oTABLA_RELOJES.EXISTE(2))
        Assert.True(oTABLA_RELOJES.EXISTE(3))
        Assert.Equal("Portón", oTABLA_RELOJES.DESCRIPCION(1))
        Assert.Equal(5005, oTABLA_RELOJES.PUERTO(1))
        ' An unknown clock code gives an empty IP rather than an error.
        Assert.Equal("", oTABLA_RELOJES.IP(9))

        ' The SQL listing joins in the clock type, whose description the last check reads as
        ' DESCRIPCION_TIPO_RELOJ.
        Dim lista = Tabla(oTABLA_RELOJES.SQL & " ORDER BY CODIGO")
        Assert.Equal({"Portón", "Depósito"}, lista.Rows.Cast(Of DataRow).Select(Function(r) r("DESCRIPCION").ToString))
        Assert.Equal(oTIPOS_RELOJ.DESCRIPCION(TiposRelojENUM.Anviz), lista.Rows(0)("DESCRIPCION_TIPO_RELOJ"))
    End Sub

    <Fact>
    Public Sub Reloj_sin_puerto_se_lee_como_Integer_MinValue()
        ' Clock 2 was created with an empty port, which is stored as NULL. PUERTO turns NULL into
        ' Integer.MinValue, so callers must look for that value, not for zero.
        Assert.Equal(Integer.MinValue, oTABLA_RELOJES.PUERTO(2))
        Assert.Equal(DBNull.Value, Tabla("SELECT PUERTO FROM TABLA_RELOJES WHERE CODIGO = 2").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Reloj_repetido_es_rechazado_y_deshecho()
        ' The first insert succeeds and the second reuses code 1, which already exists. The
        ' exception skips Commit, and disposing the transaction rolls back the first insert too,
        ' as the checks on code 5 and the count show.
        Dim ex = Assert.Throws(Of SqlException)(Sub() EnTransaccion(Sub(trs)
                                                                          oTABLA_RELOJES.INSERT(trs, 5, "Nuevo", "10.0.0.5", 4370, TiposRelojENUM.ZK)
                                                                          oTABLA_RELOJES.INSERT(trs, 1, "Otro", "10.0.0.6", 4370, TiposRelojENUM.ZK)
                                                                      End Sub))
        Assert.Equal(2627, ex.Number)
        Assert.False(oTABLA_RELOJES.EXISTE(5))
        Assert.Equal(2, oTABLA_RELOJES.SELECT_COUNT())
    End Sub

    <Fact>
    Public Sub Sin_USUARIO_el_alta_es_rechazada_como_parametro_no_enviado()
        ' With USUARIO set to Nothing, the group insert sends no value for @USUARIO, and the
        ' server refuses the call.
        USUARIO = Nothing
        Try
            Dim ex = Assert.Throws(Of SqlException)(Sub() EnTransaccion(Sub(trs) oTABLA_GRUPOS.INSERT(trs, "G1", "Grupo")))
            Assert.Equal(8178, ex.Number)
            Assert.Contains("expects the parameter '@USUARIO', which was not supplied.", ex.Message)
        Finally
            ' The shared USUARIO is restored in Finally because later tests in the same process
            ' use it. The check after this block shows that the group was not stored.
            USUARIO = Environment.UserName
        End Try
        Assert.False(oTABLA_GRUPOS.EXISTE("G1"))
    End Sub

    <Fact>
    Public Sub Version_y_llave_se_graban_y_leen()
        ' A new database starts at version 0.
        Assert.Equal(0, oVERSION.SELECT_VERSION_DATA_BASE())
        EnTransaccion(Sub(trs)
                          oVERSION.UPDATE_VERSION(trs, 3, New Date(2026, 12, 1))
                          ' The overload that takes the transaction reads inside it and sees the
                          ' uncommitted update. The overload without it sees the value once it has
                          ' been committed.
                          Assert.Equal(3, oVERSION.SELECT_VERSION_DATA_BASE(trs))
                          oVERSION.INSERT_HISTORIAL_VERSION(trs, 3, "1.3.0", New Date(2026, 12, 1), "Tercera")
                      End Sub)
        Assert.Equal(3, oVERSION.SELECT_VERSION_DATA_BASE())
        ' UPDATE_VERSION_LLAVE takes no transaction, so its change stands on its own.
        oVERSION.UPDATE_VERSION_LLAVE("ABCD1234")
        Assert.Equal("ABCD1234", oVERSION.SELECT_VERSION_LLAVE())
        ' Only INSERT_HISTORIAL_VERSION adds to VERSION_HISTORIAL, so the one row here is the one
        ' inserted above.
        Assert.Equal(1, Tabla("SELECT * FROM VERSION_HISTORIAL").Rows.Count)
    End Sub

End Class
