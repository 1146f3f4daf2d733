Public Class Feriado_BE
End Class
