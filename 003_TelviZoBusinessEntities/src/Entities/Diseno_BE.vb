Public Class Diseno_BE
End Class
