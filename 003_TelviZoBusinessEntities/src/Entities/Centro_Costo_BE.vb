Public Class Centro_Costo_BE

    Public Class DetalleBE

        Public Class DetalleDestinoContableBE
        End Class
    End Class

    Public Class EmpresaBE
    End Class
End Class
