Imports AlroTro

''' <summary>
''' AlroTro's schedules, calendars, code tables, employees and movements, each on a fresh database
''' of the SQL Server stand-in.
''' </summary>
Public Class AlroTroMovimientosTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so this initializer runs once per
    ''' test and each test gets its own database before its first statement.
    ''' </summary>
    Private ReadOnly base As String = BaseTP.Nueva()
    ''' <summary>
    ''' The reference day, a Monday; the weekday columns checked later rely on it.
    ''' </summary>
    Private ReadOnly dia As New Date(2026, 12, 14)

    ''' <summary>
    ''' Shifts as oTABLA_HORARIOS takes them, in minutes after midnight: (entrada, salida) pairs.
    ''' </summary>
    Private Shared Function Turnos(ParamArray horas As Short()) As DataTable
        ' Columns are added with no type, so they hold text. The tests read shift times back as
        ' Short, which means the insert converts them.
        Dim dt As New DataTable
        For Each columna In {"DESCRIPCION", "HORA_ENTRADA", "HORA_INICIA_ENTRADA", "HORA_TERMINA_ENTRADA", "HORA_SALIDA", "HORA_INICIA_SALIDA", "HORA_TERMINA_SALIDA"}
            dt.Columns.Add(columna)
        Next
        ' Walks the arguments two at a time. For example, Turnos(480, 720, 780, 1020) makes two
        ' rows: "Turno 1" from 480 to 720 and "Turno 2" from 780 to 1020. With no arguments it
        ' returns the columns and no rows, which the tests use for a schedule with no shifts.
        For i = 0 To horas.Length - 1 Step 2
            ' Each window spans 30 minutes either side of its time. For entry 480 the window is
            ' 450 to 510; for exit 720 it is 690 to 750. Verified later as 17:30 from 1020 + 30.
            dt.Rows.Add("Turno " & (i \ 2 + 1), horas(i), horas(i) - 30, horas(i) + 30, horas(i + 1), horas(i + 1) - 30, horas(i + 1) + 30)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Adds employee `legajo` with a fixed schedule. -32768 goes in the clock-code slot and reads
    ''' back as SHORT_VACIO. The empty area and group codes do not need matching rows for the insert
    ''' to work.
    ''' </summary>
    Private Shared Sub AgregarLegajo(trs As SqlTransaction, legajo As String)
        oTABLA_LEGAJOS.INSERT(trs, legajo, "Pérez, Ana", "20123456", TiposSexoENUM.Femenino, True, "", "", -32768, TiposHorarioENUM.Fijo, 1, True, "", True)
    End Sub

    <Fact>
    Public Sub Horarios_numeran_reemplazan_turnos_y_se_quitan()
        ' These are assigned inside the lambda, so the codes returned by INSERT are still
        ' available after the transaction ends.
        Dim primero, segundo As Integer
        EnTransaccion(Sub(trs)
                          primero = oTABLA_HORARIOS.INSERT(trs, "Mañana", 255, Turnos(480, 720, 780, 1020))
                          segundo = oTABLA_HORARIOS.INSERT(trs, "Tarde", 65280, Turnos(840, 1320))
                      End Sub)
        ' On an empty table, codes start at 1 and go up by one per insert.
        Assert.Equal({1, 2}, {primero, segundo})
        Assert.Equal(2, oTABLA_HORARIOS.SELECT_COUNT())
        Assert.Equal(255, oTABLA_HORARIOS.COLOR(1))
        ' A code with no row gives Integer.MinValue, not an exception.
        Assert.Equal(Integer.MinValue, oTABLA_HORARIOS.COLOR(9))
        Assert.Equal("Tarde", oTABLA_HORARIOS.DESCRIPCION(2))
        ' HH_ENTRADA formats minutes as HH:mm: 480 gives 08:00, 780 gives 13:00 and 840 gives
        ' 14:00. The list covers the shifts of both schedules, three in all.
        Assert.Equal({"08:00", "13:00", "14:00"}, Tabla(oTABLA_HORARIOS_TURNOS.SQL & " ORDER BY HORA_ENTRADA").Rows.Cast(Of DataRow).Select(Function(r) r("HH_ENTRADA").ToString))
        ' The shift entering at 780 leaves at 1020, which the SQL shows as 17:00.
        Assert.Equal("17:00", Tabla(oTABLA_HORARIOS_TURNOS.SQL & " WHERE HORA_ENTRADA = 780").Rows(0)("HH_SALIDA"))

        ' UPDATE replaces the whole set of shifts. Schedule 1 goes from two shifts to the one
        ' given here, 420 to 900.
        EnTransaccion(Sub(trs) oTABLA_HORARIOS.UPDATE(trs, 1, "Mañana corrida", 128, Turnos(420, 900)))
        Dim filas1 = Tabla("SELECT * FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = 1")
        Assert.Equal(1, filas1.Rows.Count)
        ' HORA_ENTRADA comes back as Short, although the DataTable held it as text.
        Assert.Equal(420S, filas1.Rows(0)("HORA_ENTRADA"))
        Assert.Equal("Mañana corrida", oTABLA_HORARIOS.DESCRIPCION(1))

        ' Deleting a schedule also removes its shifts, as the next two checks show.
        EnTransaccion(Sub(trs) oTABLA_HORARIOS.DELETE(trs, 1))
        Assert.False(oTABLA_HORARIOS.EXISTE(1))
        Assert.Equal(0, Tabla("SELECT * FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = 1").Rows.Count)
        ' After code 1 is deleted, the next insert gets 3, so the freed code is not handed out
        ' again. An empty shift table is accepted.
        EnTransaccion(Sub(trs) Assert.Equal(3, oTABLA_HORARIOS.INSERT(trs, "Noche", 0, Turnos())))
    End Sub

    <Fact>
    Public Sub Turnos_de_horario_se_superponen_aun_si_solo_se_tocan()
        EnTransaccion(Sub(trs) oTABLA_HORARIOS.INSERT(trs, "Mañana", 0, Turnos(480, 720)))
        ' Ranges that only touch a shift count as overlapping. 720 to 900 meets the exit at 720,
        ' and 300 to 480 meets the entry at 480. Starting one minute later, at 721, does not
        ' overlap.
        Assert.True(oTABLA_HORARIOS_TURNOS.EXISTE(1, 720, 900))
        Assert.True(oTABLA_HORARIOS_TURNOS.EXISTE(1, 300, 480))
        Assert.False(oTABLA_HORARIOS_TURNOS.EXISTE(1, 721, 900))
        ' The check is limited to the schedule given; schedule 2 has no shifts.
        Assert.False(oTABLA_HORARIOS_TURNOS.EXISTE(2, 480, 720))
        ' These lookups take no schedule code. They find the shift whose span holds 600 to 660,
        ' here 480 to 720, and return its name and times.
        Assert.Equal("Turno 1", oTABLA_HORARIOS_TURNOS.DESCRIPCION(600, 660))
        Assert.Equal(480S, oTABLA_HORARIOS_TURNOS.HORA_ENTRADA(600, 660))
        Assert.Equal(720S, oTABLA_HORARIOS_TURNOS.HORA_SALIDA(600, 660))
        ' When no shift holds the range, the name is an empty string.
        Assert.Equal("", oTABLA_HORARIOS_TURNOS.DESCRIPCION(800, 900))

        EnTransaccion(Sub(trs)
                          ' UPDATE takes one more time than INSERT. The leading 480 is the current
                          ' entry that picks the row; then come the new entry 540 with its window
                          ' 510 to 570, and the new exit 900 with its window 870 to 930.
                          oTABLA_HORARIOS_TURNOS.UPDATE(trs, 1, "Corrido", 480, 540, 510, 570, 900, 870, 930)
                          oTABLA_HORARIOS_TURNOS.INSERT(trs, 1, "Extra", 1000, 990, 1010, 1100, 1090, 1110)
                          ' Removes the "Extra" shift, found by its entry 1000, inside the same
                          ' transaction that added it. Only the updated shift is left.
                          oTABLA_HORARIOS_TURNOS.DELETE(trs, 1, 1000)
                      End Sub)
        Dim filas = Tabla("SELECT * FROM TABLA_HORARIOS_TURNOS WHERE CODIGO = 1")
        Assert.Equal(1, filas.Rows.Count)
        Assert.Equal("Corrido", filas.Rows(0)("DESCRIPCION"))
        Assert.Equal(900S, filas.Rows(0)("HORA_SALIDA"))
    End Sub

    <Fact>
    Public Sub Calendarios_numeran_y_se_quitan_con_sus_dias_y_turnos()
        Dim codigo As Integer
        EnTransaccion(Sub(trs)
                          ' Only the first number, minimum hours 8, is checked here; the UPDATE
                          ' below changes it to 9.
                          codigo = oTABLA_CALENDARIOS.INSERT(trs, "General", 8, 2, 10, 15, TiposHoraFinSemanaENUM.HorasExtras)
                          ' SHORT_VACIO and an empty name mark a day with no schedule; with no
                          ' shifts given, nothing is copied for it.
                          oTABLA_CALENDARIOS_JORNADAS.INSERT(trs, codigo, dia, SHORT_VACIO, "", Turnos())
                          oTABLA_CALENDARIOS_TURNOS.INSERT(trs, codigo, dia, "T", dia.AddHours(8), dia.AddHours(8), dia.AddHours(8), dia.AddHours(12), dia.AddHours(12), dia.AddHours(12))
                      End Sub)
        Assert.Equal(1, codigo)
        Assert.True(oTABLA_CALENDARIOS.EXISTE(codigo, dia))
        Assert.Equal(1, oTABLA_CALENDARIOS.SELECT_COUNT())
        Assert.Equal(8D, oTABLA_CALENDARIOS.SELECT_HORAS_MINIMAS(codigo))
        Assert.False(oTABLA_CALENDARIOS.SELECT_FERIADOS_LABORALBES(codigo))
        ' The name of the weekend-hours type comes from the list SQL and is compared ignoring
        ' case.
        Assert.Equal("Horas extras", Tabla(oTABLA_CALENDARIOS.SQL).Rows(0)("DESCRIPCION_TIPO_HORA_FIN_SEMANA").ToString, ignoreCase:=True)

        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS.UPDATE(trs, codigo, "General 2", 9, 2, 10, 15, TiposHoraFinSemanaENUM.HorasNormales))
        Assert.Equal(9D, oTABLA_CALENDARIOS.SELECT_HORAS_MINIMAS(codigo))

        ' Deleting a calendar also deletes its days and its shifts; all three counts drop to zero.
        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS.DELETE(trs, codigo))
        Assert.Equal(0, oTABLA_CALENDARIOS.SELECT_COUNT())
        Assert.Equal(0, oTABLA_CALENDARIOS_JORNADAS.SELECT_COUNT())
        Assert.Equal(0, Tabla(oTABLA_CALENDARIOS_TURNOS.SQL).Rows.Count)
    End Sub

    <Fact>
    Public Sub Dias_de_calendario_guardan_su_horario_y_turnos()
        EnTransaccion(Sub(trs)
                          ' Calendar 1 gets one day with schedule 4 and the next day with none.
                          ' The shifts of a calendar day are stored separately below.
                          oTABLA_CALENDARIOS_JORNADAS.INSERT(trs, 1, dia, 4, "Mañana", Turnos())
                          oTABLA_CALENDARIOS_JORNADAS.INSERT(trs, 1, dia.AddDays(1), SHORT_VACIO, "", Turnos())
                          oTABLA_CALENDARIOS_TURNOS.INSERT(trs, 1, dia, "T1", dia.AddHours(7.5), dia.AddHours(8), dia.AddHours(8.5), dia.AddHours(11.5), dia.AddHours(12), dia.AddHours(12.5))
                      End Sub)
        Assert.True(oTABLA_CALENDARIOS_JORNADAS.EXISTE(1, dia))
        Assert.Equal(2, oTABLA_CALENDARIOS_JORNADAS.SELECT_COUNT())
        Assert.Equal(4S, oTABLA_CALENDARIOS_JORNADAS.CODIGO_HORARIO(1, dia))
        Assert.Equal(SHORT_VACIO, oTABLA_CALENDARIOS_JORNADAS.CODIGO_HORARIO(1, dia.AddDays(1)))
        ' A day with no row gives SHORT_VACIO, the same as a day stored with no schedule.
        Assert.Equal(SHORT_VACIO, oTABLA_CALENDARIOS_JORNADAS.CODIGO_HORARIO(1, dia.AddDays(5)))
        Assert.Equal("Mañana", oTABLA_CALENDARIOS_JORNADAS.DESCRIPCION_HORARIO(1, dia))
        ' A new day starts with zero minimum hours and zero simple extra hours. UPDATE sets them
        ' to 7.5 and 1.5.
        Assert.Equal({0D, 0D}, {oTABLA_CALENDARIOS_JORNADAS.HORAS_MINIMAS(1, dia), oTABLA_CALENDARIOS_JORNADAS.SELECT_HORAS_EXTRAS_SIMPLES(1, dia)})
        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS_JORNADAS.UPDATE(trs, 1, dia, 5, "Tarde", 7.5D, 1.5D, 10))
        Assert.Equal(5S, oTABLA_CALENDARIOS_JORNADAS.CODIGO_HORARIO(1, dia))
        Assert.Equal({7.5D, 1.5D}, {oTABLA_CALENDARIOS_JORNADAS.HORAS_MINIMAS(1, dia), oTABLA_CALENDARIOS_JORNADAS.SELECT_HORAS_EXTRAS_SIMPLES(1, dia)})
        ' The weekday comes from DATEPART(dw) with Monday as 1: 2026-12-14 is a Monday.
        Dim lista = Tabla(oTABLA_CALENDARIOS_JORNADAS.SQL & " ORDER BY FECHA")
        Assert.Equal(1, lista.Rows(0)("DIA_SEMANA"))
        Assert.Equal("Lu", lista.Rows(0)("DESCRIPCION_DIA_SEMANA"))
        Assert.Equal("Ma", lista.Rows(1)("DESCRIPCION_DIA_SEMANA"))

        ' Calendar shifts: overlap (touching counts), change by the old entry time, removal.
        Assert.True(oTABLA_CALENDARIOS_TURNOS.EXISTE(1, dia, dia.AddHours(12), dia.AddHours(14)))
        ' Times are given as (window start, time, window end), so this shift runs from 8:00 to
        ' 12:00. 12:00 to 14:00 touches the exit and overlaps. 12:30 to 14:00 does not, even
        ' though 12:30 is the end of the exit window, so only the entry and exit times are
        ' compared.
        Assert.False(oTABLA_CALENDARIOS_TURNOS.EXISTE(1, dia, dia.AddHours(12.5), dia.AddHours(14)))
        ' 8:00 is the current entry that finds the shift. After the change the entry is 9:00,
        ' which is why the DELETE below uses 9:00 as the key.
        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS_TURNOS.UPDATE(trs, 1, dia, "T1b", dia.AddHours(8), dia.AddHours(8.5), dia.AddHours(9), dia.AddHours(9.5), dia.AddHours(12.5), dia.AddHours(13), dia.AddHours(13.5)))
        Assert.Equal("T1b", Tabla(oTABLA_CALENDARIOS_TURNOS.SQL).Rows(0)("DESCRIPCION"))
        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS_TURNOS.DELETE(trs, 1, dia, dia.AddHours(9)))
        Assert.Equal(0, Tabla(oTABLA_CALENDARIOS_TURNOS.SQL).Rows.Count)

        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS_JORNADAS.DELETE(trs, 1, dia))
        Assert.False(oTABLA_CALENDARIOS_JORNADAS.EXISTE(1, dia))
    End Sub

    <Fact>
    Public Sub Fecha_DATE_coincide_con_fecha_hora_solo_a_medianoche()
        ' The day is given with a time of 10:00. FECHA stores only the day at midnight, so the
        ' check at midnight finds it, the check at 10:00 does not, and the value read back is
        ' midnight.
        EnTransaccion(Sub(trs) oTABLA_CALENDARIOS_JORNADAS.INSERT(trs, 1, dia.AddHours(10), 4, "Mañana", Turnos()))
        Assert.True(oTABLA_CALENDARIOS_JORNADAS.EXISTE(1, dia))
        Assert.False(oTABLA_CALENDARIOS_JORNADAS.EXISTE(1, dia.AddHours(10)))
        Assert.Equal(dia, CDate(Tabla("SELECT FECHA FROM TABLA_CALENDARIOS_JORNADAS").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Tablas_de_codigos_se_agregan_cambian_y_quitan()
        EnTransaccion(Sub(trs)
                          oTABLA_AREAS.INSERT(trs, "A1", "Administración")
                          oTABLA_AREAS.INSERT(trs, "A2", "Planta")
                          oTABLA_GRUPOS.INSERT(trs, "G1", "Grupo 1")
                          ' Leave code 7 is added with ACUMULA_AUSENCIAS set; the update below
                          ' clears it.
                          oTABLA_LICENCIAS.INSERT(trs, 7, "Enfermedad", True)
                      End Sub)
        EnTransaccion(Sub(trs)
                          oTABLA_AREAS.UPDATE(trs, "A1", "Administración central")
                          oTABLA_AREAS.DELETE(trs, "A2")
                          ' The group is added as "G1" but updated as "g1", and the later read of
                          ' "G1" shows the change. Key matching here ignores case.
                          oTABLA_GRUPOS.UPDATE(trs, "g1", "Grupo uno")
                          oTABLA_LICENCIAS.UPDATE(trs, 7, "Enfermedad larga", False)
                      End Sub)
        Assert.Equal("Administración central", oTABLA_AREAS.SELECT_DESCRIPCION("A1"))
        Assert.False(oTABLA_AREAS.EXISTE("A2"))
        Assert.Equal(1, oTABLA_AREAS.SELECT_COUNT())
        Assert.Equal("Grupo uno", oTABLA_GRUPOS.SELECT_DESCRIPCION("G1"))
        Assert.Equal(1, oTABLA_GRUPOS.SELECT_COUNT())
        Assert.Equal("Enfermedad larga", oTABLA_LICENCIAS.SELECT_DESCRIPCION(7))
        Assert.False(oTABLA_LICENCIAS.ACUMULA_AUSENCIAS(7))
        Assert.True(oTABLA_LICENCIAS.EXISTE(7))
        EnTransaccion(Sub(trs)
                          oTABLA_GRUPOS.DELETE(trs, "G1")
                          oTABLA_LICENCIAS.DELETE(trs, 7)
                      End Sub)
        Assert.Equal(0, oTABLA_GRUPOS.SELECT_COUNT() + oTABLA_LICENCIAS.SELECT_COUNT())
    End Sub

    <Fact>
    Public Sub Legajos_se_agregan_cambian_y_quitan_con_sus_movimientos()
        EnTransaccion(Sub(trs)
                          oTABLA_AREAS.INSERT(trs, "A1", "Administración")
                          AgregarLegajo(trs, "100")
                          oMOVIMIENTOS_FICHADAS.INSERT(trs, "100", dia.AddHours(8), TiposFichadaENUM.Entrada, TiposRegistroFichadaENUM.Manual, "")
                          oMOVIMIENTOS_LICENCIAS.INSERT(trs, "100", dia, dia.AddDays(2), 7)
                      End Sub)
        Assert.True(oTABLA_LEGAJOS.EXISTE("100"))
        Assert.Equal("Pérez, Ana", oTABLA_LEGAJOS.SELECT_NOMBRE("100"))
        Assert.Equal(SHORT_VACIO, oTABLA_LEGAJOS.SELECT_CODIGO_RELOJ("100"))
        Assert.Equal(TiposHorarioENUM.Fijo, oTABLA_LEGAJOS.SELECT_TIPO_HORARIO("100"))
        Assert.Equal(TiposSexoENUM.Femenino, oTABLA_LEGAJOS.SELECT_TIPO_SEXO("100"))
        Assert.True(oTABLA_LEGAJOS.CONTABILIZAR_HORAS_EXTRAS("100"))
        Assert.Equal(1S, oTABLA_LEGAJOS.SELECT_CODIGO_CONVENIO("100"))

        ' The group is passed as Nothing and stored as DBNull. The clock code becomes 1, and the
        ' fifth and twelfth flags become False.
        EnTransaccion(Sub(trs) oTABLA_LEGAJOS.UPDATE(trs, "100", "Pérez, Ana María", "20123456", TiposSexoENUM.Femenino, False, "A1", Nothing, 1, TiposHorarioENUM.Flexible, 1, False, "Nota", True))
        Assert.Equal("A1", oTABLA_LEGAJOS.CODIGO_AREA("100"))
        Assert.Equal(DBNull.Value, Tabla("SELECT CODIGO_GRUPO FROM TABLA_LEGAJOS").Rows(0)(0))
        Assert.Equal(1S, oTABLA_LEGAJOS.SELECT_CODIGO_RELOJ("100"))
        Assert.Equal("Nota", oTABLA_LEGAJOS.SELECT_OBSERVACIONES("100"))
        Assert.False(oTABLA_LEGAJOS.EXPORTAR_NOVEDADES("100"))

        Dim lista = Tabla(oTABLA_LEGAJOS.SQL)
        Assert.Equal("Administración", lista.Rows(0)("DESCRIPCION_AREA"))
        ' The list joins the area's name, and clock code 1 is listed as "Entrada".
        Assert.Equal("Entrada", lista.Rows(0)("DESCRIPCION_RELOJ"))

        ' Deleting an employee also removes their punches and leaves, which the next two checks
        ' confirm.
        EnTransaccion(Sub(trs) oTABLA_LEGAJOS.DELETE(trs, "100"))
        Assert.False(oTABLA_LEGAJOS.EXISTE("100"))
        Assert.False(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(8)))
        Assert.False(oMOVIMIENTOS_LICENCIAS.EXISTE_LEGAJO("100"))
    End Sub

    <Fact>
    Public Sub Dias_de_legajo_copian_los_turnos_del_horario()
        Dim horario As Integer
        EnTransaccion(Sub(trs)
                          horario = oTABLA_HORARIOS.INSERT(trs, "Mañana", 0, Turnos(480, 720, 780, 1020))
                          ' Adding an employee's day copies the schedule's shifts into
                          ' TABLA_LEGAJOS_JORNADAS_TURNOS, with minutes turned into times on that
                          ' day. 480 becomes 08:00 and 780 becomes 13:00.
                          oTABLA_LEGAJOS_JORNADAS.INSERT(trs, "100", dia, horario, "Mañana")
                          ' Integer.MinValue as the schedule gives a day with no schedule; it
                          ' reads back as SHORT_VACIO and copies no shifts.
                          oTABLA_LEGAJOS_JORNADAS.INSERT(trs, "100", dia.AddDays(1), Integer.MinValue, "")
                      End Sub)
        Assert.True(oTABLA_LEGAJOS_JORNADAS.EXISTE("100", dia))
        Assert.Equal(2, oTABLA_LEGAJOS_JORNADAS.SELECT_COUNT())
        Assert.Equal(CShort(horario), oTABLA_LEGAJOS_JORNADAS.CODIGO_HORARIO("100", dia))
        Assert.Equal(SHORT_VACIO, oTABLA_LEGAJOS_JORNADAS.CODIGO_HORARIO("100", dia.AddDays(1)))
        Assert.Equal("Mañana", oTABLA_LEGAJOS_JORNADAS.DESCRIPCION_HORARIO("100", dia))
        Assert.Equal({0D, 0D}, {oTABLA_LEGAJOS_JORNADAS.HORAS_MINIMAS("100", dia), oTABLA_LEGAJOS_JORNADAS.SELECT_HORAS_EXTRAS_SIMPLES("100", dia)})
        ' The day stored with no schedule gets one here. Only the schedule code and the 7.5 and
        ' 1.5 hours are checked afterwards.
        EnTransaccion(Sub(trs) oTABLA_LEGAJOS_JORNADAS.UPDATE(trs, "100", dia.AddDays(1), TiposHorarioENUM.Fijo, CShort(horario), "Mañana", 7.5D, 1.5D, 10))
        Assert.Equal(CShort(horario), oTABLA_LEGAJOS_JORNADAS.LEGAJO_HORARIO("100", dia.AddDays(1)))
        Assert.Equal({7.5D, 1.5D}, {oTABLA_LEGAJOS_JORNADAS.HORAS_MINIMAS("100", dia.AddDays(1)), oTABLA_LEGAJOS_JORNADAS.SELECT_HORAS_EXTRAS_SIMPLES("100", dia.AddDays(1))})

        Dim filas = Tabla("SELECT * FROM TABLA_LEGAJOS_JORNADAS_TURNOS ORDER BY HORA_ENTRADA")
        ' Only the two shifts of the first day exist; the later schedule UPDATE does not add
        ' shifts for the second day.
        Assert.Equal({dia.AddHours(8), dia.AddHours(13)}, filas.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("HORA_ENTRADA"))))
        ' The second shift's exit window ends at 1020 + 30 = 1050 minutes, which is 17:30.
        Assert.Equal(dia.AddHours(17.5), CDate(filas.Rows(1)("HORA_TERMINA_SALIDA")))
        Assert.Equal(1, Tabla(oTABLA_LEGAJOS_JORNADAS.SQL & " ORDER BY FECHA").Rows(0)("DIA_SEMANA"))

        ' Deleting the day also removes its copied shifts.
        EnTransaccion(Sub(trs) oTABLA_LEGAJOS_JORNADAS.DELETE(trs, "100", dia))
        Assert.False(oTABLA_LEGAJOS_JORNADAS.EXISTE("100", dia))
        Assert.Equal(0, Tabla("SELECT * FROM TABLA_LEGAJOS_JORNADAS_TURNOS").Rows.Count)
    End Sub

    <Fact>
    Public Sub Fichadas_numeran_cambian_tipo_y_se_quitan()
        Dim registros As New List(Of Integer)
        EnTransaccion(Sub(trs)
                          AgregarLegajo(trs, "100")
                          ' Punches are numbered in order of insert, 1 then 2; INSERT returns each
                          ' number.
                          registros.Add(oMOVIMIENTOS_FICHADAS.INSERT(trs, "100", dia.AddHours(8), TiposFichadaENUM.Entrada, TiposRegistroFichadaENUM.Automatico, ""))
                          registros.Add(oMOVIMIENTOS_FICHADAS.INSERT(trs, "100", dia.AddHours(12), TiposFichadaENUM.Salida, TiposRegistroFichadaENUM.Automatico, ""))
                      End Sub)
        Assert.Equal({1, 2}, registros)
        Assert.True(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(8)))
        Assert.False(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(9)))
        Assert.Equal(TiposFichadaENUM.Salida, oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("100", dia.AddHours(12)))
        Assert.True(oMOVIMIENTOS_FICHADAS.ACTIVO("100", dia.AddHours(8)))

        EnTransaccion(Sub(trs)
                          ' These setters take the transaction as an argument, so their writes
                          ' commit or roll back with the others in the same block.
                          oMOVIMIENTOS_FICHADAS.TIPO_FICHADA("100", dia.AddHours(12), trs) = TiposFichadaENUM.Inesperado
                          oMOVIMIENTOS_FICHADAS.TIPO_REGISTRO("100", dia.AddHours(12), trs) = TiposRegistroFichadaENUM.Manual
                          oMOVIMIENTOS_FICHADAS.ACTIVO("100", dia.AddHours(8), trs) = False
                          ' Sets the pairing type on punch 1. The list below shows its description
                          ' in the first row.
                          oMOVIMIENTOS_FICHADAS.UPDATE_TIPO_APAREO(trs, 1, dia, TiposApareoFichadas.EntradaHorarioFijo)
                          ' Punch 2 moves from 12:00 to 12:30. The next read therefore uses the
                          ' new time.
                          oMOVIMIENTOS_FICHADAS.UPDATE(trs, 2, "100", dia.AddHours(12.5), TiposFichadaENUM.Salida, TiposRegistroFichadaENUM.Manual, "corregida")
                      End Sub)
        Assert.Equal(TiposRegistroFichadaENUM.Manual, oMOVIMIENTOS_FICHADAS.TIPO_REGISTRO("100", dia.AddHours(12.5)))
        Assert.False(oMOVIMIENTOS_FICHADAS.ACTIVO("100", dia.AddHours(8)))

        Dim lista = Tabla(oMOVIMIENTOS_FICHADAS.SQL & " ORDER BY REGISTRO")
        Assert.Equal("Pérez, Ana", lista.Rows(0)("NOMBRE"))
        Assert.Equal("Lunes", lista.Rows(0)("DESCRIPCION_DIA_SEMANA"))
        Assert.Equal(oTIPOS_APAREO_FICHADA.DESCRIPCION(TiposApareoFichadas.EntradaHorarioFijo), lista.Rows(0)("DESCRIPCION_TIPO_APAREO"))
        Assert.Equal("corregida", lista.Rows(1)("OBSERVACIONES"))

        EnTransaccion(Sub(trs) oMOVIMIENTOS_FICHADAS.DELETE(trs, "100", dia.AddHours(8)))
        Assert.False(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(8)))
        ' With punch 1 deleted and punch 2 still there, the next number is 3.
        EnTransaccion(Sub(trs) Assert.Equal(3, oMOVIMIENTOS_FICHADAS.INSERT(trs, "100", dia.AddHours(18), TiposFichadaENUM.Salida, TiposRegistroFichadaENUM.Manual, "")))
    End Sub

    <Fact>
    Public Sub Transaccion_deshecha_no_deja_nada()
        ' This connection is separate from the one the read methods use, so their reads only see
        ' committed data.
        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using trs = cn.BeginTransaction()
                oMOVIMIENTOS_FICHADAS.INSERT(trs, "100", dia.AddHours(8), TiposFichadaENUM.Entrada, TiposRegistroFichadaENUM.Automatico, "")
                ' The table drop is inside the transaction too. After the rollback, TABLA_AREAS
                ' still exists and counting it gives 0 instead of failing.
                DROP_TABLE(trs, "TABLA_AREAS")
                ' Another connection sees only what is committed.
                Assert.False(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(8)))
                trs.Rollback()
            End Using
        End Using
        Assert.False(oMOVIMIENTOS_FICHADAS.EXISTE("100", dia.AddHours(8)))
        Assert.Equal(0, oTABLA_AREAS.SELECT_COUNT())
    End Sub

    <Fact>
    Public Sub Feriados_se_agregan_cambian_y_quitan()
        EnTransaccion(Sub(trs)
                          ' The two flags are (masculine, feminine). The second insert passes
                          ' True, False, and reads back as feminine False and masculine True.
                          oMOVIMIENTOS_FERIADOS.INSERT(trs, New Date(2026, 12, 25), "Navidad", True, True)
                          oMOVIMIENTOS_FERIADOS.INSERT(trs, New Date(2026, 12, 8), "Inmaculada", True, False)
                      End Sub)
        Assert.True(oMOVIMIENTOS_FERIADOS.EXISTE(New Date(2026, 12, 25)))
        Assert.Equal(2, oMOVIMIENTOS_FERIADOS.SELECT_COUNT())
        Assert.False(oMOVIMIENTOS_FERIADOS.SELECT_FEMENINO(New Date(2026, 12, 8)))
        Assert.True(oMOVIMIENTOS_FERIADOS.SELECT_MASCULINO(New Date(2026, 12, 8)))
        ' A date with no holiday row gives False.
        Assert.False(oMOVIMIENTOS_FERIADOS.SELECT_MASCULINO(New Date(2026, 12, 9)))

        EnTransaccion(Sub(trs)
                          ' Swapping the flags to False, True makes the feminine read give True.
                          oMOVIMIENTOS_FERIADOS.UPDATE(trs, New Date(2026, 12, 8), "Inmaculada", False, True)
                          oMOVIMIENTOS_FERIADOS.DELETE(trs, New Date(2026, 12, 25))
                      End Sub)
        Assert.True(oMOVIMIENTOS_FERIADOS.SELECT_FEMENINO(New Date(2026, 12, 8)))
        Assert.False(oMOVIMIENTOS_FERIADOS.EXISTE(New Date(2026, 12, 25)))
        ' Inserting a date that already exists fails. EnTransaccion lets the SqlException through,
        ' and 2627 is SQL Server's number for a duplicate key violation.
        Dim ex = Assert.Throws(Of SqlException)(Sub() EnTransaccion(Sub(trs) oMOVIMIENTOS_FERIADOS.INSERT(trs, New Date(2026, 12, 8), "Otra vez", True, True)))
        Assert.Equal(2627, ex.Number)
    End Sub

    <Fact>
    Public Sub Jornadas_se_agregan_cambian_cuentan_y_quitan()
        EnTransaccion(Sub(trs)
                          AgregarLegajo(trs, "100")
                          ' The hour values are stored as Single: 8 becomes HORAS_N = 8.0F. After
                          ' the UPDATE below, the second value, 2, is HORAS_S.
                          oMOVIMIENTOS_JORNADAS.INSERT(trs, "100", dia, "Mañana", 8, 1, 0, 0, "")
                      End Sub)
        Assert.Equal(8.0F, Tabla("SELECT HORAS_N FROM MOVIMIENTOS_JORNADAS").Rows(0)(0))
        EnTransaccion(Sub(trs) oMOVIMIENTOS_JORNADAS.UPDATE(trs, "100", dia, "Tarde", 7, 2, 0, 0, "cambio"))
        Assert.Equal(2.0F, Tabla("SELECT HORAS_S FROM MOVIMIENTOS_JORNADAS").Rows(0)(0))
        Assert.Equal("Tarde", oMOVIMIENTOS_JORNADAS.DESCRIPCION_HORARIO("100", dia))
        Assert.True(oMOVIMIENTOS_JORNADAS.EXISTE("100", dia))
        Assert.True(oMOVIMIENTOS_JORNADAS.EXISTE_LEGAJO("100"))
        Assert.Equal(1, oMOVIMIENTOS_JORNADAS.SELECT_COUNT())
        ' CADENA_SELECT joins the employee's name and the short weekday name.
        Dim lista = Tabla(oMOVIMIENTOS_JORNADAS.CADENA_SELECT)
        Assert.Equal("Pérez, Ana", lista.Rows(0)("NOMBRE"))
        Assert.Equal("Lu", lista.Rows(0)("DESCRIPCION_DIA_SEMANA"))

        EnTransaccion(Sub(trs) oMOVIMIENTOS_JORNADAS.DELETE(trs, "100", dia))
        Assert.Equal(0, oMOVIMIENTOS_JORNADAS.SELECT_COUNT())
    End Sub

    <Fact>
    Public Sub Justificaciones_numeran_cambian_y_se_quitan()
        Dim registros As New List(Of Integer)
        EnTransaccion(Sub(trs)
                          AgregarLegajo(trs, "100")
                          ' Two justifications of different types on the same day get numbers 1
                          ' and 2.
                          registros.Add(oMOVIMIENTOS_JUSTIFICACIONES.INSERT(trs, "100", dia, TiposJustificacionENUM.Permiso_llegar_tarde, "Médico"))
                          registros.Add(oMOVIMIENTOS_JUSTIFICACIONES.INSERT(trs, "100", dia, TiposJustificacionENUM.Permiso_salida_anticipada, "Trámite"))
                      End Sub)
        Assert.Equal({1, 2}, registros)
        Assert.True(oMOVIMIENTOS_JUSTIFICACIONES.EXISTE("100", dia, TiposJustificacionENUM.Permiso_llegar_tarde))
        Assert.Equal("Médico", oMOVIMIENTOS_JUSTIFICACIONES.DESCRIPCION("100", dia, TiposJustificacionENUM.Permiso_llegar_tarde))

        EnTransaccion(Sub(trs)
                          ' Justification 1 moves to the next day, and justification 2 is removed
                          ' by its number. The lookups afterwards use the moved day.
                          oMOVIMIENTOS_JUSTIFICACIONES.UPDATE(trs, 1, "100", dia.AddDays(1), TiposJustificacionENUM.Permiso_llegar_tarde, "Turno médico")
                          oMOVIMIENTOS_JUSTIFICACIONES.DELETE(trs, 2)
                      End Sub)
        Assert.False(oMOVIMIENTOS_JUSTIFICACIONES.EXISTE("100", dia, TiposJustificacionENUM.Permiso_salida_anticipada))
        Assert.Equal("Turno médico", oMOVIMIENTOS_JUSTIFICACIONES.DESCRIPCION("100", dia.AddDays(1), TiposJustificacionENUM.Permiso_llegar_tarde))
        Dim lista = Tabla(oMOVIMIENTOS_JUSTIFICACIONES.CADENA_SELECT)
        Assert.Equal(1, lista.Rows.Count)
        Assert.Equal("Pérez, Ana", lista.Rows(0)("NOMBRE"))
    End Sub

    <Fact>
    Public Sub Licencias_se_superponen_y_cubren_dias()
        EnTransaccion(Sub(trs)
                          oTABLA_LICENCIAS.INSERT(trs, 7, "Enfermedad", True)
                          AgregarLegajo(trs, "100")
                          ' The leave runs from 14:00 on the first day to 18:00 nine days later.
                          ' INSERT returns its number, 1.
                          Assert.Equal(1, oMOVIMIENTOS_LICENCIAS.INSERT(trs, "100", dia.AddHours(14), dia.AddDays(9).AddHours(18), 7))
                      End Sub)
        ' A day is covered from the start's day to the end's day.
        Assert.True(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia))
        Assert.True(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia.AddDays(9)))
        Assert.False(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia.AddDays(10)))
        Assert.Equal(7S, oMOVIMIENTOS_LICENCIAS.SELECT_CODIGO("100", dia.AddDays(3)))
        ' An uncovered day gives Short.MinValue as the leave code.
        Assert.Equal(Short.MinValue, oMOVIMIENTOS_LICENCIAS.SELECT_CODIGO("100", dia.AddDays(12)))
        ' The start is returned with its time, 14:00, not moved to midnight.
        Assert.Equal(dia.AddHours(14), oMOVIMIENTOS_LICENCIAS.SELECT_FECHA_COMIENZA("100", dia))
        ' Overlap: a start or an end inside another leave.
        Assert.True(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia.AddDays(5), dia.AddDays(15)))
        ' Both 5 to 15 and 11 to 15 are compared with the stored span of days 0 to 9. Day 5 falls
        ' inside it; days 11 and 15 do not.
        Assert.False(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia.AddDays(11), dia.AddDays(15)))

        ' Moving the leave to days 20 to 22 leaves the first day uncovered, and the list still
        ' holds that one leave.
        EnTransaccion(Sub(trs) oMOVIMIENTOS_LICENCIAS.UPDATE(trs, 1, "100", dia.AddDays(20), dia.AddDays(22), 7))
        Assert.False(oMOVIMIENTOS_LICENCIAS.EXISTE("100", dia))
        Assert.Equal(1, Tabla(oMOVIMIENTOS_LICENCIAS.CADENA_SELECT).Rows.Count)
        ' Leaves are deleted by their number; afterwards the employee has none.
        EnTransaccion(Sub(trs) oMOVIMIENTOS_LICENCIAS.DELETE(trs, 1))
        Assert.False(oMOVIMIENTOS_LICENCIAS.EXISTE_LEGAJO("100"))
    End Sub

End Class
