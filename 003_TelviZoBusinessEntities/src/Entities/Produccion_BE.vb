Public Class Produccion_BE

    Public Class DetalleBE
    End Class

    Public Class DetalleOS
    End Class
End Class
