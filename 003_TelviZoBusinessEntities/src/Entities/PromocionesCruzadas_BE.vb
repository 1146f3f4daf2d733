Public Class PromocionesCruzadas_BE

    Public Class CategoriasBE
    End Class

    Public Class SucursalesBE
    End Class
End Class
