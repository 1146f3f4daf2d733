Public Class Movimiento_Caja_Venta_BE
End Class
