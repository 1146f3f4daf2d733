Public Class Detalle_Caja_Banco_BE

    Public Class DetalleBE
    End Class
End Class
