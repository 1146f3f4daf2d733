Public Class Fase_Responsable_BE
End Class
