Public Class Conductores_BE
End Class
