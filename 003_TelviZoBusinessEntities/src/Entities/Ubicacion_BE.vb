''' <summary>
''' Holds five text fields, Puerto_Impresion among them.
''' </summary>
Public Class Ubicacion_BE

    Public Property Abreviado As String
    Public Property Codigo_Estado As String
    Public Property Codigo_Ubicacion As String
    Public Property Puerto_Impresion As String
    Public Property Ubicacion As String
End Class
