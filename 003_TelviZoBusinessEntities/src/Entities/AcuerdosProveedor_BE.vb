Public Class AcuerdosProveedor_BE

    Public Class DetalleBE
    End Class
End Class
