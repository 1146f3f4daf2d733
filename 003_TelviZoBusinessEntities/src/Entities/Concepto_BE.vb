Public Class Concepto_BE
End Class
