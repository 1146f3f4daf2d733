Public Class Zonas_Comercial_BE
End Class
