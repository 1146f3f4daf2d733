Public Class Adjuntar_BE

    Public Class DetalleBE
    End Class
End Class
