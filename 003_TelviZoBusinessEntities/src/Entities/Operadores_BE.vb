Public Class Operadores_BE
End Class
