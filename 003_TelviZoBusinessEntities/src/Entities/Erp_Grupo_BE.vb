Public Class Erp_Grupo_BE

    Public Class DetalleBE
    End Class
End Class
