Public Class ListaPrecio_BE
End Class
