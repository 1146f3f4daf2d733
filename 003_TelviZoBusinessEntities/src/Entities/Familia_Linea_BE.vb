Public Class Familia_Linea_BE
End Class
