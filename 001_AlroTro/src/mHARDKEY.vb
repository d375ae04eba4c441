''' <summary>
''' Exposes one public integer constant, 10, to the rest of the program.
''' </summary>
Public Module mHARDKEY

    Public Const CONST_HARDKEY_MODULO As Integer = 10

End Module
