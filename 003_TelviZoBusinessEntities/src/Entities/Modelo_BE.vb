Public Class Modelo_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Modelo As Integer
    Public Property Modelo As String
End Class
