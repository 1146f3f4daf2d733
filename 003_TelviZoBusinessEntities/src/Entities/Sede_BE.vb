''' <summary>
''' Holds three text fields: Codigo_Estado, Codigo_Sede and Sede.
''' </summary>
Public Class Sede_BE

    Public Property Codigo_Estado As String
    Public Property Codigo_Sede As String
    Public Property Sede As String
End Class
