Public Class Producto_POS_BE
End Class
