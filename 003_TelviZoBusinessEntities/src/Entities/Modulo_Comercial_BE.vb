Public Class Modulo_Comercial_BE
End Class
