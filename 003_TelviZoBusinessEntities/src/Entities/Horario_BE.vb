Public Class Horario_BE
End Class
