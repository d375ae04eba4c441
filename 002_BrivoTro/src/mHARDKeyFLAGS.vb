''' <summary>
''' Bit numbers for HARDKEYLeerOpcional, HARDKeyGrabarOpcional and HARDKeyBorrarOpcional. Both
''' modules share the single 16-bit cell CONST_HARDKEY_OPCIONALES_CELDA_FLAG1, so each bit must be
''' unique and below 16.
''' </summary>
Public Module mHARDKeyFLAGS
    '----------------------------------
    '   Constantes de los opcionales
    '----------------------------------
    Public Const CONST_HARDKEY_MODULO_CP As Integer = 21
    Public Const CONST_HARDKEY_MODULO_GT As Integer = 10

    'Asignación de bits a funciones opcionales para el modulo de gestion
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_SERVICIOS_AGUA As Integer = 9
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_COSTOS As Integer = 8
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_CONTABILIDAD As Integer = 7
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_YERBA_MATE As Integer = 6
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_COMPRAS As Integer = 5
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_TESORERIA As Integer = 4
    Public Const CONST_HARDKEY_OPCIONALES_BIT_GT_STOCK As Integer = 3
    'Asignación de bits a funciones opcionales para el modulo de nomina
    Public Const CONST_HARDKEY_OPCIONALES_BIT_CP_CONTABILIDAD As Integer = 2
    Public Const CONST_HARDKEY_OPCIONALES_BIT_CP_SUELDOS As Integer = 1
    Public Const CONST_HARDKEY_OPCIONALES_BIT_CP_IVA As Integer = 0

End Module
