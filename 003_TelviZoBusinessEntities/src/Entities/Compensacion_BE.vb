Public Class Compensacion_BE

    Public Class DetalleBE
    End Class
End Class
