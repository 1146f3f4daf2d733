Public Class ReposicionesDetalle_BE
End Class
