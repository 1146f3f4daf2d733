Public Class Moneda_BE
End Class
