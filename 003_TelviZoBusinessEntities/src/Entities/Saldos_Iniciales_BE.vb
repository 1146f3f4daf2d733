''' <summary>
''' Repeats five of SaldosIniciales_BE's fields, same names and types, with no cost or price values.
''' </summary>
Public Class Saldos_Iniciales_BE

    Public Property Anio As Integer
    Public Property Cantidad As Decimal
    Public Property Codigo_Almacen As String
    Public Property Codigo_Producto As String
    Public Property Fecha_Inicial As Date
End Class
