Public Class Transportista_BE
End Class
