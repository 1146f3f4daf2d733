Public Class Cierre_Caja_BE

    Public Class Detalle_CambioMoneda_BE
    End Class

    Public Class DetalleBE
    End Class
End Class
