Public Class Movimiento_Caja_Venta_Cuotas_BE

    Public Class DetalleBE
    End Class
End Class
