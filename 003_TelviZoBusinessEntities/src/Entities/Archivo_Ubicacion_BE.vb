''' <summary>
''' Carries Abreviado text, an Integer IdUbicacion and Ubicacion text, with no logic or validation.
''' </summary>
Public Class Archivo_Ubicacion_BE

    Public Property Abreviado As String
    Public Property IdUbicacion As Integer
    Public Property Ubicacion As String
End Class
