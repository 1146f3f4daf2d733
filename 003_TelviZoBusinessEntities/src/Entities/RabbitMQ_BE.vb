''' <summary>
''' The outer class has no members of its own and only groups four nested record types.
''' DetalleColaAutoBE and DetalleColaBE use the same eleven property names, but they type them
''' differently. The Auto variant uses Decimal and Integer, while DetalleColaBE holds everything
''' except cantidad as String. Moving data between them therefore needs explicit parsing. cantidad
''' is also Decimal in one and Integer in the other, so fractions do not survive a copy into
''' DetalleColaBE. DetalleColaListaPrecioBE repeats three of those fields as text.
''' DetalleColaPedidoArrowBE pairs an Integer idorder with five strings.
''' </summary>
Public Class RabbitMQ_BE

    Public Class DetalleColaAutoBE

        Public Property cantidad As Decimal
        Public Property codigo_padre As String
        Public Property codigo_producto As String
        Public Property entrada_salida As String
        Public Property idalmacen As Integer
        Public Property idempresa As Integer
        Public Property idmovimiento As Integer
        Public Property marca As String
        Public Property peso As Decimal
        Public Property porc_descuento As Decimal
        Public Property precio As Decimal
    End Class

    Public Class DetalleColaBE

        Public Property cantidad As Integer
        Public Property codigo_padre As String
        Public Property codigo_producto As String
        Public Property entrada_salida As String
        Public Property idalmacen As String
        Public Property idempresa As String
        Public Property idmovimiento As String
        Public Property marca As String
        Public Property peso As String
        Public Property porc_descuento As String
        Public Property precio As String
    End Class

    Public Class DetalleColaListaPrecioBE

        Public Property codigo_padre As String
        Public Property porc_descuento As String
        Public Property precio As String
    End Class

    Public Class DetalleColaPedidoArrowBE

        Public Property idorder As Integer
        Public Property nrofactura As String
        Public Property nroguia As String
        Public Property nroPedido As String
        Public Property pdf As String
        Public Property zip As String
    End Class
End Class
