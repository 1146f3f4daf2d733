Public Class Maquinarias_BE
End Class
