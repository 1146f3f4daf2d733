Public Class Movimiento_Cuenta_Banco_BE

    Public Class DetalleBE
    End Class
End Class
