Public Class Familia_Categoria_BE
End Class
