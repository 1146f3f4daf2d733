Imports System.IO

''' <summary>
''' Reads values from an INI file ([Seccion] lines followed by Clave=Valor lines; lines starting with
''' ";" or "#" are comments). Section and key names match without regard to case, as in Windows INI
''' files.
''' </summary>
Public Class cIniArray

    ''' <summary>
    ''' Value of Clave in Seccion of the INI file at Ruta, trimmed. A missing file, section or key
    ''' gives Predeterminado.
    ''' </summary>
    Public Function IniGet(ByVal Ruta As String, ByVal Seccion As String, ByVal Clave As String, Optional ByVal Predeterminado As String = "") As String
        If String.IsNullOrEmpty(Ruta) OrElse Not File.Exists(Ruta) Then Return Predeterminado
        Dim EnSeccion As Boolean = False
        For Each Linea As String In File.ReadAllLines(Ruta)
            Dim Texto As String = Linea.Trim()
            If Texto = "" OrElse Texto.StartsWith(";") OrElse Texto.StartsWith("#") Then Continue For
            If Texto.StartsWith("[") AndAlso Texto.EndsWith("]") Then
                EnSeccion = String.Equals(Texto.Substring(1, Texto.Length - 2).Trim(), Seccion, StringComparison.OrdinalIgnoreCase)
            ElseIf EnSeccion Then
                Dim Igual As Integer = Texto.IndexOf("="c)
                If Igual > 0 AndAlso String.Equals(Texto.Substring(0, Igual).Trim(), Clave, StringComparison.OrdinalIgnoreCase) Then
                    Return Texto.Substring(Igual + 1).Trim()
                End If
            End If
        Next
        Return Predeterminado
    End Function

End Class
