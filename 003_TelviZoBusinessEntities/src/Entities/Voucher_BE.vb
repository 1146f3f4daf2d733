Public Class Voucher_BE

    Public Class DetalleBE
    End Class
End Class
