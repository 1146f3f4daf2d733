Public Class Planeamiento_BE
End Class
