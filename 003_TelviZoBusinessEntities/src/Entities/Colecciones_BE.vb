Public Class Colecciones_BE
End Class
