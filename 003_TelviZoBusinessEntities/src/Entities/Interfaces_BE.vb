Public Class Interfaces_BE
End Class
