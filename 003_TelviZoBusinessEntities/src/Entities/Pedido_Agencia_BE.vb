Public Class Pedido_Agencia_BE
End Class
