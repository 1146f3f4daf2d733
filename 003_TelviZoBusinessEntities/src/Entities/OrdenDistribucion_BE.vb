Public Class OrdenDistribucion_BE

    Public Class ChequesBE
    End Class
End Class
