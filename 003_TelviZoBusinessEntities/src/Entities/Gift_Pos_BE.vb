Public Class Gift_Pos_BE

    Public Class DetalleBE
    End Class
End Class
