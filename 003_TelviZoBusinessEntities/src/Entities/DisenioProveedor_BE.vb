Public Class DisenioProveedor_BE
End Class
