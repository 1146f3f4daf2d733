Public Class Fases_BE

    Public Class DetalleBE
    End Class

    Public Class Fases_Movimientos
    End Class
End Class
