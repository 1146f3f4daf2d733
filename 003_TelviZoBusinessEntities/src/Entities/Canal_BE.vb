Public Class Canal_BE
End Class
