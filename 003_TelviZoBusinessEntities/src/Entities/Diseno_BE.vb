''' <summary>
''' Holds one Diseno with its string Codigo_Diseno and Codigo_Estado.
''' </summary>
Public Class Diseno_BE

    Public Property Codigo_Diseno As String
    Public Property Codigo_Estado As String
    Public Property Diseno As String
End Class
