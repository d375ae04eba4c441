' STAND-IN for Microsoft SQL Server, for running TP on a machine without it. It is not SQL Server:
' it speaks the part of the TDS protocol that System.Data.SqlClient uses, on 127.0.0.1 only, and
' hands the storage and the evaluation of each statement on to SQLite (Microsoft.Data.Sqlite),
' after rewriting the T-SQL that TP sends into SQLite's dialect (Traductor.vb).
'
' Settings, each from an argument or else the environment, else the default:
'   --port N        TP_SQLSERVER_PORT       14330   TCP port
'   --data DIR      TP_SQLSERVER_DATA       ./sqlserver-data   folder of master.db
'   --login L       TP_SQLSERVER_LOGIN      sa      login seeded into a new master
'   --password P    TP_SQLSERVER_PASSWORD   TPclave1
'   --instance I    TP_SQLSERVER_INSTANCE   SQLEXPRESS   name answered on UDP 1434

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Public CARPETA_DATOS As String
    Public PUERTO As Integer
    Public INSTANCIA As String

    Sub Main(args As String())
        PUERTO = CInt(Ajuste(args, "port", "TP_SQLSERVER_PORT", "14330"))
        CARPETA_DATOS = Path.GetFullPath(Ajuste(args, "data", "TP_SQLSERVER_DATA", "sqlserver-data"))
        INSTANCIA = Ajuste(args, "instance", "TP_SQLSERVER_INSTANCE", "SQLEXPRESS")
        Directory.CreateDirectory(CARPETA_DATOS)
        Catalogo.Iniciar(Ajuste(args, "login", "TP_SQLSERVER_LOGIN", "sa"), Ajuste(args, "password", "TP_SQLSERVER_PASSWORD", "TPclave1"))

        Dim escucha As New TcpListener(IPAddress.Loopback, PUERTO)
        escucha.Start()
        Dim hilo As New Thread(AddressOf ResponderNavegador) With {.IsBackground = True}
        hilo.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & PUERTO & " (instance " & INSTANCIA & "), data in " & CARPETA_DATOS)

        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim sesion As New Sesion(cliente)
            Dim atiende As New Thread(AddressOf sesion.Atender) With {.IsBackground = True}
            atiende.Start()
        Loop
    End Sub

    Private Function Ajuste(args As String(), nombre As String, variable As String, predeterminado As String) As String
        Dim i = Array.IndexOf(args, "--" & nombre)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return If(Environment.GetEnvironmentVariable(variable), predeterminado)
    End Function

    ''' <summary>
    ''' The SQL Server Browser's answer on UDP 1434, so that a named instance given without a port
    ''' finds this stand-in. Skipped when the port is taken.
    ''' </summary>
    Private Sub ResponderNavegador()
        Dim udp As UdpClient
        Try
            udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Catch ex As SocketException
            Exit Sub
        End Try
        Do
            Dim origen As New IPEndPoint(IPAddress.Any, 0)
            Dim pedido = udp.Receive(origen)
            If pedido.Length < 2 OrElse pedido(0) <> 4 Then Continue Do
            Dim nombre = Encoding.ASCII.GetString(pedido, 1, pedido.Length - 1).TrimEnd(ChrW(0))
            If Not String.Equals(nombre, INSTANCIA, StringComparison.OrdinalIgnoreCase) Then Continue Do
            Dim texto = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;" & INSTANCIA & ";IsClustered;No;Version;15.0.2000.5;tcp;" & PUERTO & ";;")
            Dim respuesta As New List(Of Byte) From {5, CByte(texto.Length And 255), CByte(texto.Length >> 8)}
            respuesta.AddRange(texto)
            udp.Send(respuesta.ToArray(), respuesta.Count, origen)
        Loop
    End Sub

End Module
