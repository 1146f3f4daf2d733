Public Class Plantilla_BE
End Class
