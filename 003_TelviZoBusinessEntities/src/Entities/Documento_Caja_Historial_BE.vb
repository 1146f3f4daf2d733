Public Class Documento_Caja_Historial_BE

    Public Class MovimientoHistorialBE
    End Class
End Class
