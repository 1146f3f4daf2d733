Public Class TipoPrecio_BE
End Class
