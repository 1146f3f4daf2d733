''' <summary>
''' A location with an integer id, its full name and its Abreviado text.
''' </summary>
Public Class Archivo_Ubicacion_Almacen_BE

    Public Property Abreviado As String
    Public Property IdUbicacion_Almacen As Integer
    Public Property Ubicacion_Almacen As String
End Class
