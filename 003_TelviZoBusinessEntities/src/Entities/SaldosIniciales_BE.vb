''' <summary>
''' Holds quantity, cost and price fields, the latter two as Decimal pairs suffixed _ME and _MN. It
''' also keeps an Integer Anio and a Fecha_Inicial. Saldos_Iniciales_BE repeats five of these fields
''' without the costs or prices.
''' </summary>
Public Class SaldosIniciales_BE

    Public Property Anio As Integer
    Public Property Cantidad As Decimal
    Public Property Codigo_Almacen As String
    Public Property Codigo_Producto As String
    Public Property Costo_ME As Decimal
    Public Property Costo_MN As Decimal
    Public Property Fecha_Inicial As Date
    Public Property Precio_ME As Decimal
    Public Property Precio_MN As Decimal
End Class
