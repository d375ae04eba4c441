Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Drives TP-M's windows as a user would: keys go through the controls' own KeyDown handling, and
''' the windows the program opens by itself are handled as they appear.
''' </summary>
Public Module Formularios

    Public Sub Tecla(control As Control, tecla As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {New KeyEventArgs(tecla)})
    End Sub

    Public Function Control(Of T As Control)(formulario As Form, nombre As String) As T
        Return CType(formulario.Controls.Find(nombre, True)(0), T)
    End Function

    Public Function Etiqueta(formulario As Form, barra As String, nombre As String) As String
        Return Control(Of StatusStrip)(formulario, barra).Items(nombre).Text
    End Function

    Public Sub Evento(formulario As Form, manejador As String, ParamArray argumentos As Object())
        formulario.GetType().GetMethod(manejador, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(formulario, argumentos)
    End Sub

    ''' <summary>
    ''' While it lives, each window of the given type that the program opens is handed to accion; by
    ''' default each message box is read into Textos and closed.
    ''' </summary>
    Public Class Vigia
        Implements IDisposable

        Public ReadOnly Textos As New List(Of String)
        Private ReadOnly tipo As String
        Private ReadOnly accion As Action(Of Form)
        Private ReadOnly vistas As New HashSet(Of Form)
        Private WithEvents Reloj As New Timer With {.Interval = 50}

        Public Sub New(Optional tipo As String = "MessageBoxForm", Optional accion As Action(Of Form) = Nothing)
            Me.tipo = tipo
            Me.accion = If(accion, AddressOf LeerYCerrar)
            Reloj.Start()
        End Sub

        Private Sub LeerYCerrar(caja As Form)
            Dim texto = caja.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(caja))).
                Where(Function(v) v IsNot Nothing AndAlso v.Contains(vbCrLf)).FirstOrDefault()
            Textos.Add(If(texto, caja.Text))
            caja.Close()
        End Sub

        Private Sub Reloj_Tick(sender As Object, e As EventArgs) Handles Reloj.Tick
            For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = tipo AndAlso f.Visible).ToList()
                If vistas.Add(ventana) Then accion(ventana)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Reloj.Stop()
        End Sub
    End Class

End Module
