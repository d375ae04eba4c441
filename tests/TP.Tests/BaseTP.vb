Imports AlroTro

''' <summary>
''' A fresh TP database on the SQL Server stand-in that tests/run starts, made by the AlroTro
''' example with two clocks, and the connection settings pointing at it.
''' </summary>
Public Module BaseTP

    Public ReadOnly Property SERVIDOR As String
        Get
            Return "127.0.0.1," & Environment.GetEnvironmentVariable("TP_SQLSERVER_PORT")
        End Get
    End Property

    Public Const INSTANCIA As String = "SQLEXPRESS"

    Public ReadOnly Property LOGIN As String
        Get
            Return Environment.GetEnvironmentVariable("TP_SQLSERVER_LOGIN")
        End Get
    End Property

    Public ReadOnly Property PASSWORD As String
        Get
            Return Environment.GetEnvironmentVariable("TP_SQLSERVER_PASSWORD")
        End Get
    End Property

    Public Function Nueva() As String
        Dim nombre = "TP_" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim carpeta = Path.Combine(Path.GetTempPath(), "tp-bases")
        Assert.Equal(0, AlroTroCrearBase.Program.Main({SERVIDOR, INSTANCIA, LOGIN, PASSWORD, nombre, carpeta, "Empresa de Prueba",
                                                      "1;Entrada;127.0.0.1;4370;ZK", "2;Planta;localhost;;Anviz"}))
        Return nombre
    End Function

    ''' <summary>
    ''' Runs trabajo in a transaction of its own and commits it.
    ''' </summary>
    Public Sub EnTransaccion(trabajo As Action(Of SqlTransaction))
        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER)
            cn.Open()
            Using trs = cn.BeginTransaction()
                trabajo(trs)
                trs.Commit()
            End Using
        End Using
    End Sub

    Public Function Tabla(sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, CADENA_CONEXION_SQLSERVER)
            da.Fill(dt)
        End Using
        Return dt
    End Function

End Module
