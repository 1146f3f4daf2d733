Public Class Localizacion_BE
End Class
