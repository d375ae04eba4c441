' STAND-IN for the ZK SDK (zkemkeeper, a Windows COM library), which cannot be had here. It is not
' the maker's SDK: it holds only the members TP-M calls, and its clock is a device file
' (Dispositivo.vb): connecting to an address with no device file fails as an unreachable clock
' does, and the punches read are the file's lines.

Public Class CZKEM

    ''' <summary>
    ''' The code GetLastError gives after a failed connection.
    ''' </summary>
    Public Const ERROR_SIN_CONEXION As Integer = -1

    Private direccion As String
    Private ultimoError As Integer
    Private registros As List(Of Fichada)
    Private siguiente As Integer

    Public Function Connect_Net(IPAdd As String, Portl As Integer) As Boolean
        If Dispositivo.Leer(IPAdd) Is Nothing Then
            ultimoError = ERROR_SIN_CONEXION
            direccion = Nothing
            Return False
        End If
        direccion = IPAdd
        ultimoError = 0
        Return True
    End Function

    Public Sub Disconnect()
        direccion = Nothing
        registros = Nothing
    End Sub

    Public Function RegEvent(dwMachineNumber As Integer, EventMask As Integer) As Boolean
        Return Conectado()
    End Function

    Public Sub GetLastError(ByRef dwErrorCode As Integer)
        dwErrorCode = ultimoError
    End Sub

    Public Function EnableDevice(dwMachineNumber As Integer, bFlag As Boolean) As Boolean
        Return Conectado()
    End Function

    ''' <summary>
    ''' Status 6 is the number of punches in the clock's memory; no other status is kept here.
    ''' </summary>
    Public Function GetDeviceStatus(dwMachineNumber As Integer, dwStatus As Integer, ByRef dwValue As Integer) As Boolean
        If Not Conectado() OrElse dwStatus <> 6 Then Return False
        dwValue = Dispositivo.Leer(direccion).Count
        Return True
    End Function

    ''' <summary>
    ''' Reads the clock's punches into the buffer that SSR_GetGeneralLogData walks.
    ''' </summary>
    Public Function ReadGeneralLogData(dwMachineNumber As Integer) As Boolean
        If Not Conectado() Then Return False
        registros = Dispositivo.Leer(direccion)
        siguiente = 0
        Return True
    End Function

    ''' <summary>
    ''' The next punch of the buffer; False when none is left.
    ''' </summary>
    Public Function SSR_GetGeneralLogData(dwMachineNumber As Integer, ByRef dwEnrollNumber As String, ByRef dwVerifyMode As Integer,
                                          ByRef dwInOutMode As Integer, ByRef dwYear As Integer, ByRef dwMonth As Integer, ByRef dwDay As Integer,
                                          ByRef dwHour As Integer, ByRef dwMinute As Integer, ByRef dwSecond As Integer, ByRef dwWorkCode As Integer) As Boolean
        If registros Is Nothing OrElse siguiente >= registros.Count Then Return False
        Dim f = registros(siguiente)
        siguiente += 1
        dwEnrollNumber = f.Legajo
        dwVerifyMode = 1
        dwInOutMode = f.Codigo
        dwYear = f.FechaHora.Year : dwMonth = f.FechaHora.Month : dwDay = f.FechaHora.Day
        dwHour = f.FechaHora.Hour : dwMinute = f.FechaHora.Minute : dwSecond = f.FechaHora.Second
        dwWorkCode = 0
        Return True
    End Function

    Private Function Conectado() As Boolean
        If direccion Is Nothing Then ultimoError = ERROR_SIN_CONEXION
        Return direccion IsNot Nothing
    End Function

End Class
