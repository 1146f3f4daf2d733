Public Class Vendedor_BE
End Class
