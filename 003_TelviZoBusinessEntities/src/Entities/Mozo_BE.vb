Public Class Mozo_BE
End Class
