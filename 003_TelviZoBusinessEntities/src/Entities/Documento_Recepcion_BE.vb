Public Class Documento_Recepcion_BE

    Public Class DetalleBE
    End Class
End Class
