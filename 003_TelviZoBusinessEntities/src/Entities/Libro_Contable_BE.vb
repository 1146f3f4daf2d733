Public Class Libro_Contable_BE

    Public Class DetalleBE
    End Class
End Class
