Public Class Caracteristicas_BE

    Public Class ItemBE
    End Class
End Class
