Public Class Proyecto_BE
End Class
