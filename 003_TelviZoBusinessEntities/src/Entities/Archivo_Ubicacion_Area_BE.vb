''' <summary>
''' Carries Abreviado text, an Integer IdUbicacion_Area and Ubicacion_Area text, with no logic.
''' </summary>
Public Class Archivo_Ubicacion_Area_BE

    Public Property Abreviado As String
    Public Property IdUbicacion_Area As Integer
    Public Property Ubicacion_Area As String
End Class
