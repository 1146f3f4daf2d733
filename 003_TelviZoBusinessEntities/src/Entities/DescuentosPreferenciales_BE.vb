Public Class DescuentosPreferenciales_BE

    Public Class MarcaCategoriaBE
    End Class

    Public Class MarcasBE
    End Class

    Public Class MarcasCategoriaItemBE
    End Class
End Class
