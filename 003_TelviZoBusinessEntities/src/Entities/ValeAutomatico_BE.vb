Public Class ValeAutomatico_BE

    Public Class CategoriasBE
    End Class

    Public Class MarcasBE
    End Class

    Public Class TemporadasBE
    End Class
End Class
