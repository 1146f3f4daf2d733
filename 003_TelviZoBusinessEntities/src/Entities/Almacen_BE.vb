Public Class Almacen_BE
End Class
