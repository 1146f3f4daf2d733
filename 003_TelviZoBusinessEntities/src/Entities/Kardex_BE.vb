Public Class Kardex_BE

    Public Class DetalleBE
    End Class

    Public Class DetalleIdKardexEstadosBE
    End Class
End Class
