Public Class Chequera_BE

    Public Class DetalleBE

        Public Class DetalleItemBE
        End Class
    End Class
End Class
