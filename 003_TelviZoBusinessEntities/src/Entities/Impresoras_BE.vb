Public Class Impresoras_BE
End Class
