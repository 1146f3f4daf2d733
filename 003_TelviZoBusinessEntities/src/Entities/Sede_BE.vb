Public Class Sede_BE
End Class
