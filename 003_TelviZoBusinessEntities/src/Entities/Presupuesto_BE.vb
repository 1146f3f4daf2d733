Public Class Presupuesto_BE

    Public Class DetalleBE
    End Class
End Class
