''' <summary>
''' Holds four Strings, including the key Codigo_Modelo, with no validation.
''' </summary>
Public Class Modelo_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Modelo As String
    Public Property Modelo As String
End Class
