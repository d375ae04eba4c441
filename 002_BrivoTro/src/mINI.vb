Imports System.IO

''' <summary>
''' Writes settings files such as HARDKey.INI: [SECCION] lines followed by CLAVE=VALOR lines.
''' </summary>
Public Module mINI

    ''' <summary>
    ''' Sets one key of one section, replacing its old value. The file and the section are created
    ''' when missing. Section and key names are compared without regard to case.
    ''' </summary>
    Public Sub Grabar_Ini(ByVal seccion As String, ByVal clave As String, ByVal valor As String, ByVal archivo As String)
        Dim lineas As New List(Of String)
        If File.Exists(archivo) Then
            lineas.AddRange(File.ReadAllLines(archivo))
        End If

        Dim inicio = lineas.FindIndex(Function(l) String.Equals(l.Trim, "[" & seccion & "]", StringComparison.OrdinalIgnoreCase))
        If inicio < 0 Then
            lineas.Add("[" & seccion & "]")
            inicio = lineas.Count - 1
        End If

        ' The section runs up to the next [header] or the end of the file.
        Dim fin = inicio + 1
        Do While fin < lineas.Count AndAlso Not lineas(fin).TrimStart.StartsWith("[")
            Dim igual = lineas(fin).IndexOf("="c)
            If igual >= 0 AndAlso String.Equals(lineas(fin).Substring(0, igual).Trim, clave, StringComparison.OrdinalIgnoreCase) Then
                lineas(fin) = clave & "=" & valor
                File.WriteAllLines(archivo, lineas)
                Exit Sub
            End If
            fin += 1
        Loop

        lineas.Insert(fin, clave & "=" & valor)
        File.WriteAllLines(archivo, lineas)
    End Sub

End Module
