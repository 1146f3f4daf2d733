Public Class Conceptos_Gastos_BE
End Class
