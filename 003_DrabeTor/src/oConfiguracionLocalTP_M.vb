Imports System.IO

''' <summary>
''' TP-M's local settings: where its database is, which clocks it polls and how often. They live in
''' CONFIGURACION_LOCAL_TP_M.XML inside the folder chosen in oConfiguracionPATHs.PATH_ACTUAL.
''' </summary>
Public Class oConfiguracionLocalTP_M
    ''' <summary>
    ''' Init fills this path and XmlConfiguracion, so it must run before Grabar or any property. It
    ''' must also run after oConfiguracionPATHs.PATH_ACTUAL is set, because the path is computed
    ''' only once, inside Init.
    ''' </summary>
    Private Shared PATH_CONFIGURACION As String
    Private Shared XmlConfiguracion As Xml.XmlDocument
    ''' <summary>
    ''' Used only when the file does not exist. It holds every element that the properties read, so
    ''' a new file answers them all: empty texts for the connection, no clocks, and a download
    ''' frequency of 1.
    ''' </summary>
    Private Shared plantilla As String = "<CONFIGURACION>" & vbCrLf &
"<SERVIDOR_SQLSERVER></SERVIDOR_SQLSERVER>" & vbCrLf &
"<INSTANCIA_SQLSERVER></INSTANCIA_SQLSERVER>" & vbCrLf &
"<LOGIN_NAME_SQLSERVER></LOGIN_NAME_SQLSERVER>" & vbCrLf &
"<PASSWORD_SQLSERVER></PASSWORD_SQLSERVER>" & vbCrLf &
"<NOMBRE_BASE_DATOS></NOMBRE_BASE_DATOS>" & vbCrLf &
"<LISTA_RELOJES>" & vbCrLf &
"</LISTA_RELOJES>" & vbCrLf &
"<FRECUENCIA_DESCARGA_FICHADAS>1</FRECUENCIA_DESCARGA_FICHADAS>" & vbCrLf &
"</CONFIGURACION>"

    Public Shared Sub Init()

        XmlConfiguracion = New Xml.XmlDocument

        PATH_CONFIGURACION = oConfiguracionPATHs.PATH_ACTUAL & "\CONFIGURACION_LOCAL_TP_M.XML"
        If File.Exists(PATH_CONFIGURACION) Then
            ' An existing file is loaded as it stands. If an element is missing from it,
            ' SelectSingleNode in Valor returns Nothing and the matching property throws
            ' NullReferenceException.
            XmlConfiguracion.Load(PATH_CONFIGURACION)
        Else
            ' The template is saved right away, so the next Init finds the file and loads it
            ' instead of starting over.
            XmlConfiguracion.LoadXml(plantilla)
            Grabar()
        End If

    End Sub

    Public Shared Sub Grabar()
        XmlConfiguracion.Save(PATH_CONFIGURACION)
    End Sub

    ''' <summary>
    ''' "//" &amp; nombre finds the first element with that name at any depth. Setting a value
    ''' changes only the document in memory; nothing reaches the disk until Grabar is called.
    ''' </summary>
    Private Shared Property Valor(nombre As String) As String
        Get
            Return XmlConfiguracion.SelectSingleNode("//" & nombre).InnerText
        End Get
        Set(value As String)
            XmlConfiguracion.SelectSingleNode("//" & nombre).InnerText = value
        End Set
    End Property

    Public Shared Property SERVIDOR_SQLSERVER As String
        Get
            Return Valor("SERVIDOR_SQLSERVER")
        End Get
        Set(value As String)
            Valor("SERVIDOR_SQLSERVER") = value
        End Set
    End Property

    Public Shared Property INSTANCIA_SQLSERVER As String
        Get
            Return Valor("INSTANCIA_SQLSERVER")
        End Get
        Set(value As String)
            Valor("INSTANCIA_SQLSERVER") = value
        End Set
    End Property

    Public Shared Property LOGIN_NAME_SQLSERVER As String
        Get
            Return Valor("LOGIN_NAME_SQLSERVER")
        End Get
        Set(value As String)
            Valor("LOGIN_NAME_SQLSERVER") = value
        End Set
    End Property

    Public Shared Property PASSWORD_SQLSERVER As String
        Get
            Return Valor("PASSWORD_SQLSERVER")
        End Get
        Set(value As String)
            Valor("PASSWORD_SQLSERVER") = value
        End Set
    End Property

    Public Shared Property NOMBRE_BASE_DATOS As String
        Get
            Return Valor("NOMBRE_BASE_DATOS")
        End Get
        Set(value As String)
            Valor("NOMBRE_BASE_DATOS") = value
        End Set
    End Property

    Public Shared Property FRECUENCIA_DESCARGA_FICHADAS As Short
        Get
            ' An empty or non-numeric text throws FormatException, and a value above 32767 throws
            ' OverflowException.
            Return Short.Parse(Valor("FRECUENCIA_DESCARGA_FICHADAS"))
        End Get
        Set(value As Short)
            Valor("FRECUENCIA_DESCARGA_FICHADAS") = value.ToString()
        End Set
    End Property

    Public Shared Property LISTA_RELOJES As List(Of Short)
        Get
            ' Returns a new list, so changing it does not change the XML. Assign LISTA_RELOJES and
            ' call Grabar to keep changes.
            Dim NUEVO As New List(Of Short)
            Dim nodo = XmlConfiguracion.SelectSingleNode("//LISTA_RELOJES")

            ' Every child's text is parsed, whatever the child's name. For example,
            ' <RELOJ>3</RELOJ><RELOJ>7</RELOJ> gives {3, 7}. The template's LISTA_RELOJES holds
            ' only whitespace, which XmlDocument drops when it loads by default, so a new file
            ' gives an empty list.
            For i = 0 To nodo.ChildNodes.Count - 1
                NUEVO.Add(Short.Parse(nodo.ChildNodes.Item(i).InnerText))
            Next
            Return NUEVO
        End Get
        Set(value As List(Of Short))
            Dim nodo = XmlConfiguracion.SelectSingleNode("//LISTA_RELOJES")

            ' RemoveAll drops the old children and any attributes. The list is then rebuilt as
            ' RELOJ elements in the list's order, and duplicates are kept.
            nodo.RemoveAll()
            For Each x In value
                Dim elemento = XmlConfiguracion.CreateElement("RELOJ")
                elemento.AppendChild(XmlConfiguracion.CreateTextNode(x.ToString()))
                nodo.AppendChild(elemento)
            Next
        End Set
    End Property

End Class
