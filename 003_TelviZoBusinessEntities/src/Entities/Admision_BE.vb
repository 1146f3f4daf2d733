Public Class Admision_BE
End Class
