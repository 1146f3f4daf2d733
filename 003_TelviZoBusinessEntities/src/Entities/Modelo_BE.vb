Public Class Modelo_BE
End Class
