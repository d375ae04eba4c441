' Part of the clock stand-ins (stubs/zkemkeeper and stubs/Anviz), compiled into both: a clock's
' memory. A clock is a text file in the folder that the environment variable TP_RELOJES names
' (./relojes when unset), named after the clock's address, such as 192.168.0.201.txt. Each line is
' one punch as the device keeps it: legajo;yyyy-MM-dd HH:mm:ss;code, the code as the device gives
' it (a ZK clock: 0 entry, 1 exit; an Anviz clock: 128 entry, 129 exit).

Imports System.Globalization
Imports System.IO

Friend Class Fichada
    Public Legajo As String
    Public FechaHora As Date
    Public Codigo As Integer
End Class

Friend Module Dispositivo

    Public Function Archivo(direccion As String) As String
        Dim carpeta = If(Environment.GetEnvironmentVariable("TP_RELOJES"), "relojes")
        Return Path.Combine(carpeta, direccion & ".txt")
    End Function

    ''' <summary>
    ''' The punches held by the clock at direccion, or Nothing when no clock answers there.
    ''' </summary>
    Public Function Leer(direccion As String) As List(Of Fichada)
        If Not File.Exists(Archivo(direccion)) Then Return Nothing
        Dim lista As New List(Of Fichada)
        For Each linea In File.ReadAllLines(Archivo(direccion))
            If linea.Trim() = "" Then Continue For
            Dim campos = linea.Split(";"c)
            lista.Add(New Fichada With {
                .Legajo = campos(0).Trim(),
                .FechaHora = Date.ParseExact(campos(1).Trim(), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                .Codigo = Integer.Parse(campos(2).Trim(), CultureInfo.InvariantCulture)})
        Next
        Return lista
    End Function

End Module
