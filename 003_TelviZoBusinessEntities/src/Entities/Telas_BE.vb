Public Class Telas_BE
End Class
