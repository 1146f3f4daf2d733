Public Class Reposiciones_Canal_BE
End Class
