Public Class Auxiliar_BE
End Class
