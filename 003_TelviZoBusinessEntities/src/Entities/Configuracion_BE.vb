Public Class Configuracion_BE
End Class
