Public Class Tipo_Identidad_BE
End Class
