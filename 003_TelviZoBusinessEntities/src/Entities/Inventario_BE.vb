Public Class Inventario_BE

    Public Class DetalleBE
    End Class
End Class
