Public Class Erp_Programa_BE

    Public Class DetalleBE
    End Class
End Class
