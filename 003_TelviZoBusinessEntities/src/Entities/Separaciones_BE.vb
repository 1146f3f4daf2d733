Public Class Separaciones_BE

    Public Class DetallesBE
    End Class
End Class
