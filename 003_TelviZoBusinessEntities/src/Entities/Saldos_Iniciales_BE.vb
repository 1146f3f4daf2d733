Public Class Saldos_Iniciales_BE
End Class
