Public Class LineaContable_BE

    Public Class DetalleBE
    End Class
End Class
