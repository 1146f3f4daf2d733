''' <summary>
''' Carries Abreviado text, an Integer IdUbicacion_Fila and Ubicacion_Fila text, with no logic.
''' </summary>
Public Class Archivo_Ubicacion_Fila_BE

    Public Property Abreviado As String
    Public Property IdUbicacion_Fila As Integer
    Public Property Ubicacion_Fila As String
End Class
