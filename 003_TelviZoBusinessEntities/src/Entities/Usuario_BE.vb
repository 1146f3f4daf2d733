Public Class Usuario_BE
End Class
