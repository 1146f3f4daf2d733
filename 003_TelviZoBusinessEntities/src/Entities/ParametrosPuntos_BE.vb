Public Class ParametrosPuntos_BE
End Class
