Public Class Clientes_BE

    Public Class CreditosBE
    End Class

    Public Class DistribucionBE
    End Class

    Public Class ReferenciaVentasBE
    End Class
End Class
