Public Class Incidencias_BE
End Class
