Public Class Programa_BE
End Class
