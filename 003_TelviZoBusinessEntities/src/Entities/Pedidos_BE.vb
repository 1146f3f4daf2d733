Public Class Pedidos_BE

    Public Class DetalleBE
    End Class

    Public Class MovimientoBE
    End Class
End Class
