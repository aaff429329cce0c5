Imports System.IO

''' <summary>
''' Reads and writes an .ini file with the Windows profile rules: sections and keys are matched
''' without regard to case, values are trimmed, and a missing file, section or key gives the
''' default. The file is read again at each call, so a value written is read back at once.
''' </summary>
Public Class IniReader

    Private ReadOnly rutaArchivo As String

    Public Sub New(ByVal rutaArchivo As String)
        Me.rutaArchivo = rutaArchivo
    End Sub

    Public Function ReadString(ByVal section As String, ByVal key As String, Optional ByVal defaultValue As String = "") As String
        Dim lineas As List(Of String) = LeerLineas()
        Dim finSeccion As Integer
        Dim indice As Integer = BuscarClave(lineas, section, key, finSeccion)
        If indice < 0 Then Return defaultValue
        Return lineas(indice).Substring(lineas(indice).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>Replaces the key's value, or adds the key at the end of its section (and the section
    ''' at the end of the file when it is missing); the other lines stay as they are.</summary>
    Public Sub Write(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lineas As List(Of String) = LeerLineas()
        Dim finSeccion As Integer
        Dim indice As Integer = BuscarClave(lineas, section, key, finSeccion)
        If indice >= 0 Then
            lineas(indice) = key & "=" & value
        ElseIf finSeccion >= 0 Then
            lineas.Insert(finSeccion, key & "=" & value)
        Else
            lineas.Add("[" & section & "]")
            lineas.Add(key & "=" & value)
        End If
        File.WriteAllLines(rutaArchivo, lineas.ToArray())
    End Sub

    Private Function LeerLineas() As List(Of String)
        If Not File.Exists(rutaArchivo) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(rutaArchivo))
    End Function

    ''' <summary>Returns the index of the key's line in the section, or -1. finSeccion is the index
    ''' after the section's last non-blank line, or -1 when the section is missing.</summary>
    Private Function BuscarClave(ByVal lineas As List(Of String), ByVal section As String, ByVal key As String, ByRef finSeccion As Integer) As Integer
        Dim enSeccion As Boolean = False
        finSeccion = -1
        For i As Integer = 0 To lineas.Count - 1
            Dim linea As String = lineas(i).Trim()
            If linea.StartsWith("[") AndAlso linea.EndsWith("]") Then
                enSeccion = String.Equals(linea.Substring(1, linea.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If enSeccion Then finSeccion = i + 1
            ElseIf enSeccion AndAlso linea <> "" Then
                finSeccion = i + 1
                Dim igual As Integer = linea.IndexOf("="c)
                If igual >= 0 AndAlso String.Equals(linea.Substring(0, igual).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function
End Class
