Public Class Tipo_Movimiento_Caja_BE
End Class
