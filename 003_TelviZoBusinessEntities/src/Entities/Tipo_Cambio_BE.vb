Public Class Tipo_Cambio_BE
End Class
