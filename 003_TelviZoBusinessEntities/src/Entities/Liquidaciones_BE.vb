Public Class Liquidaciones_BE
End Class
