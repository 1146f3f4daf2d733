Public Class Sucursal_Empresa_BE
End Class
