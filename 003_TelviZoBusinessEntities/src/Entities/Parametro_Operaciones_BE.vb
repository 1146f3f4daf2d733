Public Class Parametro_Operaciones_BE
End Class
