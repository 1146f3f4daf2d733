Public Class RabbitMQ_BE

    Public Class DetalleColaAutoBE
    End Class

    Public Class DetalleColaBE
    End Class

    Public Class DetalleColaListaPrecioBE
    End Class

    Public Class DetalleColaPedidoArrowBE
    End Class
End Class
