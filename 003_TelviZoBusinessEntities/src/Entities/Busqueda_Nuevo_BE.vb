Public Class Busqueda_Nuevo_BE
End Class
