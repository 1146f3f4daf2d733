Public Class Cuenta_Automatica_BE

    Public Class DetalleBE
    End Class
End Class
