''' <summary>
''' Holds an Integer Cantidad keyed by Integer IdCurva, IdLinea, IdMarca and IdTalla.
''' </summary>
Public Class ReposicionesPlantillaCurvas_BE

    Public Property Cantidad As Integer
    Public Property IdCurva As Integer
    Public Property IdLinea As Integer
    Public Property IdMarca As Integer
    Public Property IdTalla As Integer
End Class
