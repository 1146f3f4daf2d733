Public Class Agente_Retencion_BE
End Class
