''' <summary>
''' Holds Codigo_Programa, Programa and Codigo_Estado as plain Strings.
''' </summary>
Public Class Programa_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Programa As String
    Public Property Programa As String
End Class
