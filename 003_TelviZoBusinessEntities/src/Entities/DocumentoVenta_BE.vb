Public Class DocumentoVenta_BE

    Public Class CabeceraDocumentoDetalleDescuento
    End Class

    Public Class DetalleBE
    End Class

    Public Class MovimientoBE
    End Class

    Public Class ValesConsumidosBE
    End Class
End Class
