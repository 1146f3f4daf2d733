Public Class Parametro_Punto_Venta_BE
End Class
