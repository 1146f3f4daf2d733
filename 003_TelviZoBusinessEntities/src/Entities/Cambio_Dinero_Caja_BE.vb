Public Class Cambio_Dinero_Caja_BE
End Class
