Public Class Rango_Horas_Venta_BE
End Class
