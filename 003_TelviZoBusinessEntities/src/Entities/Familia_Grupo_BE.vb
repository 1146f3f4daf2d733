Public Class Familia_Grupo_BE
End Class
