Public Class TallasyColores_BE
End Class
