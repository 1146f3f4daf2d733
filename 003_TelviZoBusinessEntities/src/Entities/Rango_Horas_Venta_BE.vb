''' <summary>
''' Pairs a Desde value held as text with an Integer Rango.
''' </summary>
Public Class Rango_Horas_Venta_BE

    Public Property Desde As String
    Public Property Rango As Integer
End Class
