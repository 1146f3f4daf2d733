Public Class ValesConsumo_BE
End Class
