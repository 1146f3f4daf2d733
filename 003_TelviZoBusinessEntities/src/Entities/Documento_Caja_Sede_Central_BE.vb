Public Class Documento_Caja_Sede_Central_BE

    Public Class DetalleBE
    End Class

    Public Class MovimientoBE
    End Class
End Class
