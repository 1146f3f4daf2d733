Public Class Concepto_Contable_BE

    Public Class DetalleBE
    End Class
End Class
