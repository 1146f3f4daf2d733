Public Class TarjetaTipo_BE
End Class
