Public Class Familia_SubLinea_BE
End Class
