Public Class Incidentes_BE
End Class
