Public Class Financiamiento_BE

    Public Class CuotaBE
    End Class

    Public Class DetalleBE
    End Class
End Class
