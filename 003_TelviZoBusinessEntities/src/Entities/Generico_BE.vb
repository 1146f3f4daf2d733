Public Class Generico_BE
End Class
