''' <summary>
''' Declares the shared empty-code constant and the enumerations, most of them Byte-backed with
''' explicit numeric values.
''' </summary>
Public Module mTipos

    ''' <summary>
    ''' Marks a Short code as "none": INSERT and UPDATE store it as NULL, and readers return it for
    ''' NULL or a missing row.
    ''' </summary>
    Public Const SHORT_VACIO As Short = -32768

    ''' <summary>
    ''' Nulo is 0, so a TiposHorarioENUM field that was never set holds Nulo.
    ''' </summary>
    Public Enum TiposHorarioENUM As Byte
        Nulo = 0
        Fijo = 1
        Flexible = 2
        FijoFlexible = 3
    End Enum

    Public Enum KeyPressedEnum As Integer
        Otros
        [Dec]
        Entero
        Mayusculas
    End Enum




    ''' <summary>
    ''' No member has the value 0, so a variable of this type left at its default holds an unnamed
    ''' value; the same holds for every enum here that starts at 1.
    ''' </summary>
    Public Enum TiposRelojENUM As Int16
        ZK = 1
        Anviz = 2
        FingerTech = 3
    End Enum


    Public Enum TiposAlgoritmosFlexibleENUM As Byte
    Manual = 1
    Inteligente = 2
    Nulo = 0
    End Enum

    ''' <summary>
    ''' Only the first member is numbered, so each later one counts up by one: SalidaHorarioFijo is
    ''' 2 and ErrorHorarioFlexibleFichadaInesperada is 13.
    ''' </summary>
    Public Enum TiposApareoFichadas As Byte
    EntradaHorarioFijo = 1
    SalidaHorarioFijo
    EntradaHorarioFlexible
    SalidaHorarioFlexible
    ErrorOmitidoPorHorariosFijos
    ErrorHorarioFijoFichajeIgnorado
    ErrorHorarioFijoEntradaRedundante
    ErrorHorarioFijoSalidaRedundate
    ErrorHorarioFlexibleEsperabaEntrada
    ErrorHorarioFlexibleEsperabaSalida
    ErrorHorarioFlexibleNoEncontroSalida
    ErrorHorarioFlexibleRepiteFichada
    ErrorHorarioFlexibleFichadaInesperada
    End Enum

    ''' <summary>
    ''' No member has the value 2.
    ''' </summary>
    Public Enum TiposApareoTurnosENUM As Byte
    Exito = 1
    FaltaEntrada = 3
    FaltaSalida = 4
    End Enum

    ''' <summary>
    ''' Domingo through Sabado run from 0 to 6, in the same order as DayOfWeek, and Domingo2 is 7.
    ''' </summary>
    Public Enum TiposDiaSemanaENUM As Byte
    Domingo
    Lunes
    Martes
    Miercoles
    Jueves
    Viernes
    Sabado
    Domingo2
    End Enum

    Public Enum TiposExcepcionIntervaloTrabajadoENUM As Byte
    Nada = 0
    FaltaFichadaSalida
    End Enum

    ''' <summary>
    ''' Members count from 0, so Inesperado is also the default value.
    ''' </summary>
    Public Enum TiposFichadaENUM As Byte
    Inesperado = 0
    Entrada
    Salida
    End Enum

    Public Enum TiposHoraENUM As Byte
    HorasNormales = 1
    HorasExtrasSimples = 2
    HorasExtras50 = 3
    HorasExtras100 = 4
    End Enum

    Public Enum TiposHoraFinSemanaENUM As Byte
    HorasExtras = 1
    HorasNormales = 2
    End Enum

    Public Enum TiposJustificacionENUM As Byte
    Permiso_llegar_tarde = 1
    Permiso_salida_anticipada = 2
    End Enum

    Public Enum TiposLapsoTrabajadoENUM As Byte
    Diurno = 1
    Nocturno = 2
    SabadoNocurno = 3
    SabadoDiurno = 4
    SabadoDescanso = 5
    End Enum

    Public Enum TiposRegistroFichadaENUM As Byte
    Inesperado = 0
    Automatico = 1
    Manual = 2
    End Enum

    Public Enum TiposSexoENUM As Byte
    Masculino = 1
    Femenino = 2
    End Enum

End Module
