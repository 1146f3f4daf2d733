Public Class ParametrosCompras_BE
End Class
