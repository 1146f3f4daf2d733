Public Class Cierre_Diario_Pos_BE

    Public Class DetalleBE
    End Class
End Class
