Imports System.Globalization

''' <summary>
''' How values are kept in SQLite: dates and times as sortable text, so that comparisons in SQL
''' work on them; a DATE column holds its day at midnight.
''' </summary>
Module Valores

    Public Function TextoFechaHora(fecha As Date) As String
        Return fecha.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function TextoFecha(fecha As Date) As String
        Return TextoFechaHora(fecha.Date)
    End Function

    Public Function TextoHora(hora As TimeSpan) As String
        Return hora.ToString("hh\:mm\:ss\.fffffff", CultureInfo.InvariantCulture)
    End Function

    Public Function Fecha(valor As Object) As Date
        Return Date.Parse(Convert.ToString(valor, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function

    Public Function Hora(valor As Object) As TimeSpan
        Return TimeSpan.Parse(Convert.ToString(valor, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function

End Module

Public Enum TipoColumna
    Entero
    Texto
    Bit
    Real
    FechaHora
    Fecha
    Hora
End Enum

Public Class Columna
    Public Nombre As String
    Public Tipo As TipoColumna
    ''' <summary>Bytes of an integer or real value.</summary>
    Public Largo As Integer
End Class

''' <summary>
''' What one statement gives back: a result set, or the count of rows it changed.
''' </summary>
Public Class Resultado
    Public Columnas As List(Of Columna)
    Public Filas As New List(Of Object())
    Public Cantidad As Long
End Class
