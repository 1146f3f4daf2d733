Public Class ReposicionesCabecera_BE

    Public Class DetalleBE
    End Class
End Class
