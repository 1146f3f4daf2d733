Public Class Gift_Card_Sede_Central_BE

    Public Class DetalleBE
    End Class
End Class
