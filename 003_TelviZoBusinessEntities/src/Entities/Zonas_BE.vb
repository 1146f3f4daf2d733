Public Class Zonas_BE
End Class
