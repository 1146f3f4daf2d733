Public Class Puerto_BE
End Class
