Public Class Contratros_BE
End Class
