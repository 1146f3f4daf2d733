Public Class Temporada_BE
End Class
