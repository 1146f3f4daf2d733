Public Class Producto_BE

    Public Class CaracteristicasBE
    End Class

    Public Class CompraBE
    End Class

    Public Class FichaTecnicaBE
    End Class

    Public Class GaleriaBE
    End Class

    Public Class HijosBE
    End Class

    Public Class ListaPreciosBE
    End Class

    Public Class RecetaBE
    End Class
End Class
