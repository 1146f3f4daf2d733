Public Class Despachos_BE

    Public Class DetelleBE
    End Class
End Class
