Public Class Erp_Acceso_BE

    Public Class DetalleBE
    End Class
End Class
