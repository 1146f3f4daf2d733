Public Class Lista_Precio_BE

    Public Class DetalleBE
    End Class
End Class
