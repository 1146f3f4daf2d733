Public Class Partida_BE

    Public Class DetalleBE
    End Class
End Class
