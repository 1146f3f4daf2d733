Public Class ConsignacionTortevex_BE

    Public Class DetalleBE
    End Class
End Class
