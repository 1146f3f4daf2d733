Public Class SkuCliente_BE
End Class
