Public Class Parametro_POS_BE
End Class
