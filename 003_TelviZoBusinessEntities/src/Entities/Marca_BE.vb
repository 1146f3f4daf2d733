Public Class Marca_BE
End Class
