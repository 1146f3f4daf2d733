Public Class ReposicionesLocal_BE

    Public Class CategoriasBE
    End Class

    Public Class LineasBE
    End Class

    Public Class MarcasPorLocalBE
    End Class

    Public Class TemporadasBE
    End Class
End Class
