Public Class Voucher_Egreso_BE
End Class
