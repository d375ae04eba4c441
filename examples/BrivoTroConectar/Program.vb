''' <summary>
''' Connects to the HARDKey on this machine for one module (the payroll module by default, or the
''' number given) and prints whether it connected and the library's error message.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim modulo As Integer = If(args.Length > 0, Integer.Parse(args(0)), CONST_HARDKEY_MODULO_CP)

        Dim conectado = HARDKEYConectarLOCALOK(modulo)

        Console.WriteLine("Módulo " & modulo & ": " & If(conectado, "conectado", "no conectado"))
        Console.WriteLine(HARDKEY_MENSAJE_ERROR)
    End Sub
End Module
