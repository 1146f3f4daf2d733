Public Class Documento_Transaccion_BE

    Public Class DetalleBE
    End Class

    Public Class MovimientoBE
    End Class

    Public Class Vales_AplicadosBE
    End Class
End Class
