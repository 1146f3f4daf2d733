Public Class DocumentoVentaAsincrono_BE

    Public Class CabeceraDocumentoDetalleDescuentoBE
    End Class

    Public Class CabeceraGiftCardBE
    End Class

    Public Class CabeceraKardexBE
    End Class

    Public Class DetalleDocumentoBE
    End Class

    Public Class DetalleGiftCardBE
    End Class

    Public Class DetalleKardexBE
    End Class

    Public Class GiftPOSBE
    End Class

    Public Class MovimientoCuentaBancoBE
    End Class

    Public Class MovimientoCuentaBancoDetalleBE
    End Class

    Public Class MovimientoDocumentoBE
    End Class

    Public Class MPersonasBE
    End Class

    Public Class MPersonasContactoBE
    End Class

    Public Class MPersonasLocalBE
    End Class

    Public Class ValesConsumidosBE
    End Class

    Public Class ValesUtilizadosBE
    End Class
End Class
