Public Class TransformacionesBE

    Public Class DetalleBE
    End Class
End Class
