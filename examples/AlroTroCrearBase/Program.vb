''' <summary>
''' Creates the TP database: the database itself when it does not exist, then every table in one
''' transaction, the company name and the clocks given.
'''
''' AlroTroCrearBase SERVIDOR INSTANCIA LOGIN PASSWORD BASE CARPETA EMPRESA [RELOJ ...]
''' where each RELOJ is "CODIGO;DESCRIPCION;IP;PUERTO;TIPO", TIPO being ZK or Anviz and an empty
''' PUERTO a clock with no port.
''' </summary>
Public Module Program
    Function Main(args As String()) As Integer
        ' Exit codes: 2 for fewer than seven arguments, 1 when the database already exists, 0 on
        ' success. A failure during table creation is rethrown after the rollback.
        If args.Length < 7 Then
            Console.WriteLine("Uso: AlroTroCrearBase SERVIDOR INSTANCIA LOGIN PASSWORD BASE CARPETA EMPRESA [""CODIGO;DESCRIPCION;IP;PUERTO;ZK|Anviz"" ...]")
            Return 2
        End If

        ' The first five arguments are server, instance, login, password and database name. The
        ' sixth, the folder, goes only to CREATE_DATABASE below.
        ParametrosConexionBaseDatos(args(0), args(1), args(2), args(3), args(4))
        USUARIO = Environment.UserName

        If mTP.EXISTE_DATABASE(SERVIDOR_SQLSERVER, INSTANCIA_SQLSERVER, LOGIN_NAME_SQLSERVER, PASSWORD_SQLSERVER) Then
            Console.WriteLine("La base de datos " & NOMBRE_BASE_DATOS & " ya existe en " & SERVIDOR_SET_CONECTION_CRYSTAL & ": no se creó nada.")
            Return 1
        End If

        ' This runs before BeginTransaction, so the rollback below cannot undo it. If a later step
        ' fails, the new database stays in place.
        mTP.CREATE_DATABASE(args(0), args(1), args(4), args(5), args(2), args(3))
        Console.WriteLine("Base de datos " & NOMBRE_BASE_DATOS & " creada en " & args(5) & ".")

        ocnn.cnnOpen()
        ocnn.trs = ocnn.cnn.BeginTransaction()
        ' The creators run in list order, all on the one transaction. tablas.Count, 33 here, is
        ' the table count printed at the end.
        Dim tablas As New List(Of Action(Of SqlTransaction)) From {
            AddressOf oTIPOS_ALGORITMO_FLEXIBLE.CREATE, AddressOf oTIPOS_APAREO_FICHADA.CREATE, AddressOf oTIPOS_APAREO_TURNOS.CREATE,
            AddressOf oTIPOS_DIA_SEMANA.CREATE, AddressOf oTIPOS_FICHADA.CREATE, AddressOf oTIPOS_HORA.CREATE,
            AddressOf oTIPOS_HORA_FIN_SEMANA.CREATE, AddressOf oTIPOS_HORARIO.CREATE, AddressOf oTIPOS_JUSTIFICACION.CREATE,
            AddressOf oTIPOS_REGISTRO_FICHADA.CREATE, AddressOf oTIPOS_RELOJ.CREATE, AddressOf oTIPOS_SEXO.CREATE,
            AddressOf oTABLA_PARAMETROS.CREATE, AddressOf oTABLA_RELOJES.CREATE, AddressOf oTABLA_AREAS.CREATE,
            AddressOf oTABLA_GRUPOS.CREATE, AddressOf oTABLA_LICENCIAS.CREATE, AddressOf oTABLA_CONVENIOS.CREATE,
            AddressOf oTABLA_HORARIOS.CREATE, AddressOf oTABLA_HORARIOS_TURNOS.CREATE, AddressOf oTABLA_CALENDARIOS.CREATE,
            AddressOf oTABLA_CALENDARIOS_JORNADAS.CREATE, AddressOf oTABLA_CALENDARIOS_TURNOS.CREATE, AddressOf oTABLA_LEGAJOS.CREATE,
            AddressOf oTABLA_LEGAJOS_JORNADAS.CREATE, AddressOf oTABLA_LEGAJOS_JORNADAS_TURNOS.CREATE,
            AddressOf oMOVIMIENTOS_FICHADAS.CREATE, AddressOf oMOVIMIENTOS_FERIADOS.CREATE, AddressOf oMOVIMIENTOS_JORNADAS.CREATE,
            AddressOf oMOVIMIENTOS_JUSTIFICACIONES.CREATE, AddressOf oMOVIMIENTOS_LICENCIAS.CREATE,
            AddressOf oVERSION.CREATE_VERSION, AddressOf oVERSION.CREATE_VERSION_HISTORIAL}
        Try
            For Each crear In tablas
                crear(ocnn.trs)
            Next
            oTABLA_PARAMETROS.UPDATE_NOMBRE_EMPERSA(ocnn.trs, args(6))
            For Each reloj In args.Skip(7)
                Dim campos = reloj.Split(";"c)
                Dim puerto = If(campos(3) = "", Integer.MinValue, Integer.Parse(campos(3)))
                oTABLA_RELOJES.INSERT(ocnn.trs, Short.Parse(campos(0)), campos(1), campos(2), puerto, CType([Enum].Parse(GetType(TiposRelojENUM), campos(4), True), TiposRelojENUM))
            Next
            ocnn.trs.Commit()
        Catch
            ' Any failure undoes all the tables, the company name and the clocks together. Finally
            ' then closes ocnn whether or not the commit happened.
            ocnn.trs.Rollback()
            Throw
        Finally
            ocnn.cnnClose()
        End Try

        Console.WriteLine(tablas.Count & " tablas creadas. Empresa: " & oTABLA_PARAMETROS.NOMBRE_EMPRESA & ".")
        ' A separate connection is opened because ocnn was closed in Finally. The clocks are read
        ' back from the committed data.
        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using lector = New SqlCommand(oTABLA_RELOJES.SQL & " ORDER BY CODIGO", cn).ExecuteReader()
                Do While lector.Read()
                    Console.WriteLine("Reloj " & lector("CODIGO").ToString & ": " & lector("DESCRIPCION").ToString & ", " & lector("IP").ToString & ":" & lector("PUERTO").ToString & ", " & lector("DESCRIPCION_TIPO_RELOJ").ToString)
                Loop
            End Using
        End Using
        Return 0
    End Function
End Module
