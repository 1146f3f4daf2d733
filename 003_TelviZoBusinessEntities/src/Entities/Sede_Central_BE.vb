Public Class Sede_Central_BE
End Class
