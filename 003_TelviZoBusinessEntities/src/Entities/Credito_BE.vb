Public Class Credito_BE
End Class
