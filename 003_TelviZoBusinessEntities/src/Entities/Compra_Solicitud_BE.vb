Public Class Compra_Solicitud_BE

    Public Class DetalleBE

        Public Class DetalleDistribucionBE
        End Class
    End Class
End Class
