' Keeps an XML settings document in memory with a version number and a list of paths, saved as
' PATH_CONFIGURACION.XML under AlroTro.PATH_ARCHIVOS_DE_PROGRAMA. Init must run before anything
' else: it loads the file or builds it from the template, then upgrades version 0 by filling the
' first PATH. VERSION and PATHS read and edit only the in-memory document, and changes reach disk
' only through Grabar.
Imports System.IO

Public Class oConfiguracionPATHs
    Public Shared PATH_ACTUAL As String = ""
    Private Shared PATH_CONFIGURACION As String
    Private Shared XmlConfiguracion As Xml.XmlDocument
    ''' <summary>
    ''' The starting VERSION of 0 is what makes Init write the default path the first time.
    ''' </summary>
    Private Shared plantilla As String = "<CONFIGURACION>" & vbCrLf &
"<VERSION>0</VERSION>" & vbCrLf &
"<PATHS>" & vbCrLf &
"<PATH></PATH>" & vbCrLf &
"</PATHS>" & vbCrLf &
"</CONFIGURACION>"


    Public Shared Sub Init()

        XmlConfiguracion = New Xml.XmlDocument

        PATH_CONFIGURACION = AlroTro.PATH_ARCHIVOS_DE_PROGRAMA & "\PATH_CONFIGURACION.XML"
        If File.Exists(PATH_CONFIGURACION) Then
            XmlConfiguracion.Load(PATH_CONFIGURACION)
        Else
            XmlConfiguracion.LoadXml(plantilla)
            ' Leaves exactly one empty PATH, so the later "//PATH" lookup finds a node.
            PATHS = New List(Of String) From {""}
            Grabar()
        End If

        If VERSION < 1 Then
            Dim InfoNuevaVersion As DirectoryInfo = New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData)
            ' The parent of the all-users application data folder becomes the default path.
            Dim NuevoPath As String = InfoNuevaVersion.Parent.FullName

            ' "//PATH" matches the first PATH in document order, and the text is added after any
            ' text it already holds.
            XmlConfiguracion.SelectSingleNode("CONFIGURACION").SelectSingleNode("//PATH").AppendChild(XmlConfiguracion.CreateTextNode(NuevoPath))

            VERSION = 1
            Grabar()

        End If

    End Sub

    Public Shared Sub Grabar()
        XmlConfiguracion.Save(PATH_CONFIGURACION)
    End Sub



    Public Shared Property VERSION As Integer
        Get

            ' Throws if the VERSION text is not an integer.
            Return Integer.Parse(XmlConfiguracion.SelectSingleNode("//VERSION").InnerText)
        End Get
        Set(value As Integer)
            XmlConfiguracion.SelectSingleNode("//VERSION").InnerText = value.ToString()
        End Set
    End Property

    Public Shared Property PATHS As List(Of String)
        Get
            Dim NUEVO As New List(Of String)
            Dim nodo = XmlConfiguracion.SelectSingleNode("//PATHS")

            ' Every child node's text is collected, whatever its name, in document order.
            For i = 0 To nodo.ChildNodes.Count - 1
                NUEVO.Add(nodo.ChildNodes.Item(i).InnerText)
            Next
            Return NUEVO
        End Get
        Set(value As List(Of String))
            Dim nodo = XmlConfiguracion.SelectSingleNode("//PATHS")

            ' RemoveAll also drops any attributes on PATHS; entries are then written back in list
            ' order.
            nodo.RemoveAll()
            For Each x In value
                Dim elemento = XmlConfiguracion.CreateElement("PATH")
                elemento.AppendChild(XmlConfiguracion.CreateTextNode(x))
                nodo.AppendChild(elemento)

            Next


        End Set
    End Property


End Class
