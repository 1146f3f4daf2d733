Public Class CentrosComerciales_BE
End Class
