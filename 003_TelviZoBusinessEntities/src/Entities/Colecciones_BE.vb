''' <summary>
''' Plain record pairing Integer idcoleccion and idauditoria with coleccion, abreviado and state
''' text.
''' </summary>
Public Class Colecciones_BE

    Public Property abreviado As String
    Public Property codigo_estado As String
    Public Property coleccion As String
    Public Property idauditoria As Integer
    Public Property idcoleccion As Integer
End Class
