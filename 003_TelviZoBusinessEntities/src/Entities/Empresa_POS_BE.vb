Public Class Empresa_POS_BE
End Class
