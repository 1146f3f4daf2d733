Public Class Puntos_Chic_BE
End Class
