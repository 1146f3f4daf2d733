Public Class Membresia_BE

    Public Class AsistenciaBE
    End Class

    Public Class MovimientoBE
    End Class
End Class
