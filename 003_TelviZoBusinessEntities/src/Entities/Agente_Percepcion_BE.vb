Public Class Agente_Percepcion_BE
End Class
