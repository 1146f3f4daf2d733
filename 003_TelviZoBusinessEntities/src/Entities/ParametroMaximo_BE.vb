Public Class ParametroMaximo_BE
End Class
