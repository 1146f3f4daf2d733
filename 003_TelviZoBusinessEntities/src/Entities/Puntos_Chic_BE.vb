''' <summary>
''' Pairs a Decimal porcentaje with puntos_consumidos, which is held as text rather than a number.
''' </summary>
Public Class Puntos_Chic_BE

    Public Property porcentaje As Decimal
    Public Property puntos_consumidos As String
End Class
