Public Class TomaInventario_BE

    Public Class DetalleBE
    End Class
End Class
