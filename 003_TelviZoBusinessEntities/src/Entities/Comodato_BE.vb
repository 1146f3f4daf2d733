Public Class Comodato_BE

    Public Class detalleBE
    End Class
End Class
