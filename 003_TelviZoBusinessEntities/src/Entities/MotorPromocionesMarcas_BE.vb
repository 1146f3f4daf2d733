''' <summary>
''' Holds only the Integer CODIGO_MARCA, the same type as Marca_BE.Codigo_Marca; unset, it reads as
''' 0.
''' </summary>
Public Class MotorPromocionesMarcas_BE

    Public Property CODIGO_MARCA As Integer
End Class
