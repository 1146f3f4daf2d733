Public Class Kardex_POS_BE

    Public Class DetalleBE
    End Class
End Class
