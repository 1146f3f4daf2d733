Public Class ReposicionesParametros_BE

    Public Class Categoria
    End Class

    Public Class Linea
    End Class

    Public Class Marca
    End Class
End Class
