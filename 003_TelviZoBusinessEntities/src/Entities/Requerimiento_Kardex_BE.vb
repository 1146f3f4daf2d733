Public Class Requerimiento_Kardex_BE

    Public Class DetalleBE
    End Class
End Class
