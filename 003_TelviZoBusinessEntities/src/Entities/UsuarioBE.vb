Public Class UsuarioBE
End Class
