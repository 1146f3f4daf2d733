Public Class OrdenDesarrollo_BE
End Class
