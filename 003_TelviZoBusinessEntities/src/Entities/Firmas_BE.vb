Public Class Firmas_BE
End Class
