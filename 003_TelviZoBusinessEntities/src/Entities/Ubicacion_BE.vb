Public Class Ubicacion_BE
End Class
