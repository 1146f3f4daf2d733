Public Class Retencion_BE
End Class
