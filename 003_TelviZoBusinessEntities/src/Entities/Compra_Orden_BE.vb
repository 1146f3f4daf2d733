Public Class Compra_Orden_BE

    Public Class Avance_BE
    End Class

    Public Class CriteriosExterior_BE
    End Class

    Public Class DetalleBE

        Public Class DetalleDistribucionBE
        End Class
    End Class
End Class
